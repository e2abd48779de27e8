' Manages Windows audio endpoints for VoIP calls. It builds a fresh endpoint per call and pairs it
' with a media session from a session factory. It also keeps an optional active endpoint that
' start, mute and device changes act on. Call endpoints are tracked in a list under one lock, and
' each one holds a level of a reference count: the first level switches the process into a call
' audio mode (GC latency, thread-pool minimums, priority), and the last one restores the saved
' values. Releasing, stopping or disposing removes endpoints from the shared state under the lock,
' then tears them down.
Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Runtime
Imports System.Threading
Imports SIPSorcery.Media
Imports SIPSorcery.Net
Imports SIPSorceryMedia.Abstractions
Imports SIPSorceryMedia.Windows

Namespace Services
    Public Class AudioService
        Implements IDisposable

        ''' <summary>
        ''' The endpoint that start, stop and mute act on. It may be one of the tracked call
        ''' endpoints or one supplied from outside, and setting it never changes the call audio mode
        ''' depth.
        ''' </summary>
        Private _audioEndPoint As WindowsAudioEndPoint = Nothing
        ''' <summary>
        ''' Negative indices are normalised to -1 before they reach an endpoint constructor in
        ''' EnsureAudioEndPoint and CreateMediaSessionBundleAsync.
        ''' </summary>
        Private _micIndex As Integer = -1
        Private _spkIndex As Integer = -1
        ''' <summary>
        ''' The last mute state applied through this service; StopAudioAsync resets it, and
        ''' SetActiveEndPoint reapplies it to a newly set endpoint.
        ''' </summary>
        Private _isMuted As Boolean = False
        Private _disposed As Boolean = False

        ' Thread-safe media session factory with current optimized codec configuration
        Private ReadOnly _mediaSessionFactory As New RtpMediaSessionFactory()

        ''' <summary>
        ''' Guards _audioEndPoint, _endPoints, the depth counter and the saved runtime values; every
        ''' method whose name ends in Locked expects the caller to hold it.
        ''' </summary>
        Private ReadOnly _audioLock As New Object()

        ''' <summary>
        ''' Endpoints created by CreateMediaSessionBundleAsync; each is added together with one
        ''' increment of _callAudioModeDepth.
        ''' </summary>
        Private ReadOnly _endPoints As New List(Of WindowsAudioEndPoint)()
        ''' <summary>
        ''' Zero means no call audio mode is active, the saved values below are empty and the
        ''' process settings are untouched by this service.
        ''' </summary>
        Private _callAudioModeDepth As Integer = 0
        ' Save/restore runtime tweaks around active calls. Use nullable flags instead
        ' of assuming the process booted as Server/Normal/Normal.
        Private _previousLatencyMode As System.Nullable(Of GCLatencyMode) = Nothing
        Private _previousPriorityClass As System.Nullable(Of ProcessPriorityClass) = Nothing
        Private _previousMinWorkerThreads As System.Nullable(Of Integer) = Nothing
        Private _previousMinCompletionPortThreads As System.Nullable(Of Integer) = Nothing

        Public Event MuteChanged As EventHandler(Of Boolean)
        Public Event ErrorOccurred As EventHandler(Of String)

        Public ReadOnly Property IsMuted As Boolean
            Get
                Return _isMuted
            End Get
        End Property

        ' Expose indices so VideoForm prefers saved device settings
        Public Property MicrophoneIndex As Integer
            Get
                Return _micIndex
            End Get
            Set(value As Integer)
                _micIndex = value
            End Set
        End Property

        Public Property SpeakerIndex As Integer
            Get
                Return _spkIndex
            End Get
            Set(value As Integer)
                _spkIndex = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(micIndex As Integer, spkIndex As Integer)
            _micIndex = micIndex
            _spkIndex = spkIndex
        End Sub

        ''' <summary>
        ''' Creates the active endpoint lazily, only when there is no active endpoint and no tracked
        ''' call endpoint; otherwise it does nothing. The endpoint is not added to _endPoints, so it
        ''' never enters call audio mode.
        ''' </summary>
        Public Sub EnsureAudioEndPoint()
            SyncLock _audioLock
                If _audioEndPoint Is Nothing AndAlso _endPoints.Count = 0 Then
                    Dim speaker As Integer = If(_spkIndex >= 0, _spkIndex, -1)
                    Dim microphone As Integer = If(_micIndex >= 0, _micIndex, -1)
                    Dim encoder As New AudioEncoder(False, False)

                    _audioEndPoint = New WindowsAudioEndPoint(encoder, speaker, microphone, False, False)
                    RestrictAudioFormats(_audioEndPoint)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Creates an optimized media session using the thread-safe factory and current configuration.
        ''' </summary>
        Public Function CreateMediaSessionBundleAsync() As System.Threading.Tasks.Task(Of MediaSessionBundle)
            Return CreateMediaSessionBundleAsync(False)
        End Function

        Public Function CreateDefaultMicrophoneMediaSessionBundleAsync() As System.Threading.Tasks.Task(Of MediaSessionBundle)
            Return CreateMediaSessionBundleAsync(True)
        End Function

        ''' <summary>
        ''' Blocks until the asynchronous creation finishes and returns just the session; its
        ''' endpoint stays tracked and is torn down later by StopAudioAsync or Dispose.
        ''' </summary>
        Public Function CreateMediaSession() As VoIPMediaSession
            Return CreateMediaSessionBundleAsync().ConfigureAwait(False).GetAwaiter().GetResult().Session
        End Function

        ''' <summary>
        ''' With the PCMA-only setting on, restricts the endpoint to PCMA formats; an exception from
        ''' the restriction is swallowed so endpoint creation carries on.
        ''' </summary>
        Private Shared Sub RestrictAudioFormats(endPoint As WindowsAudioEndPoint)
            If endPoint Is Nothing OrElse Not AppSettings.AudioForcePcmaOnly Then Return
            Try
                endPoint.RestrictFormats(Function(format) format.Codec = AudioCodecsEnum.PCMA)
            Catch
            End Try
        End Sub

        Private Shared Sub ConfigureAudioRtpBuffer(session As VoIPMediaSession)
            If session Is Nothing OrElse Not AppSettings.AudioRtpReorderBufferEnabled Then Return
            Try
                Dim audioStream = session.AudioStream
                If audioStream Is Nothing Then Return
                ' Clamps the configured delay to 20–250 ms: a setting of 10 becomes 20, 500
                ' becomes 250, and 80 stays 80.
                Dim bufferMs = Math.Max(20, Math.Min(250, AppSettings.AudioRtpReorderBufferMs))
                audioStream.AddBuffer(TimeSpan.FromMilliseconds(bufferMs))
            Catch
            End Try
        End Sub

        ' Set the active endpoint for the next call (used by IncomingCallManager)
        Public Sub SetActiveEndPoint(endPoint As WindowsAudioEndPoint)
            ' Replaces the active endpoint without disposing the previous one or changing call
            ' audio mode. If muted, the new endpoint is paused so mute carries over; that pause is
            ' not awaited.
            SyncLock _audioLock
                _audioEndPoint = endPoint
            End SyncLock

            If _isMuted AndAlso endPoint IsNot Nothing Then
                Try
                    endPoint.PauseAudio()
                Catch
                End Try
            End If
        End Sub

        ' Release a specific endpoint that was in use for a call
        Public Sub ReleaseEndPoint(endPoint As WindowsAudioEndPoint)
            If endPoint IsNot Nothing Then
                Dim hadOwnedEndPoint As Boolean
                SyncLock _audioLock
                    hadOwnedEndPoint = _endPoints.Remove(endPoint)
                    ' Clear active endpoint if it matches
                    If _audioEndPoint Is endPoint Then
                        _audioEndPoint = Nothing
                    End If
                    ' Externally supplied endpoints were created outside factory.CreateAsync,
                    ' so only decrement the nested runtime-tweak counter for owned endpoints.
                    If hadOwnedEndPoint Then
                        ExitCallAudioModeLocked()
                    End If
                End SyncLock

                ' Dispose the endpoint if it's disposable
                Try
                    Dim disposable = TryCast(endPoint, IDisposable)
                    If disposable IsNot Nothing Then
                        disposable.Dispose()
                    End If
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The indices are stored before any check, so later creations use them even when no
        ''' rebuild happens. While any call endpoint is tracked, the method returns without touching
        ''' the active endpoint.
        ''' </summary>
        Public Sub ChangeDevices(micIndex As Integer, spkIndex As Integer)
            _micIndex = micIndex
            _spkIndex = spkIndex
            SyncLock _audioLock
                If _endPoints.Count > 0 Then Return
            End SyncLock
            SyncLock _audioLock
                ' A rebuild happens only when an active endpoint already exists. With none, the
                ' indices just wait for the next creation. A call that took an endpoint since the
                ' check above also skips it.
                If _audioEndPoint IsNot Nothing AndAlso _endPoints.Count = 0 Then
                    Try
                        Dim disposable = TryCast(_audioEndPoint, IDisposable)
                        If disposable IsNot Nothing Then
                            disposable.Dispose()
                        End If
                    Catch
                    End Try
                    _audioEndPoint = Nothing
                    ' Built from the raw stored indices, unlike EnsureAudioEndPoint, so a negative
                    ' index reaches the constructor as stored.
                    _audioEndPoint = New WindowsAudioEndPoint(New AudioEncoder(False, False), _spkIndex, _micIndex, False, False)
                    RestrictAudioFormats(_audioEndPoint)
                    ' SetActiveEndPoint carries the mute state over to the new endpoint.
                    SetActiveEndPoint(_audioEndPoint)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Walks the exception and then each inner exception, and returns True as soon as any
        ''' message contains waveInOpen, ignoring case; a null exception returns False.
        ''' </summary>
        Public Shared Function IsWaveInOpenFailure(ex As Exception) As Boolean
            Dim current = ex
            Do While current IsNot Nothing
                If current.Message IsNot Nothing AndAlso current.Message.IndexOf("waveInOpen", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
                current = current.InnerException
            Loop
            Return False
        End Function

        ' Active-call scheduling can outlive a single endpoint, so keep
        ' one reference count for all core audio endpoints in this service.
        Private Sub EnterCallAudioModeLocked()
            ' Only the first entry saves and changes settings; nested entries just increment the
            ' depth. Each tweak has its own Try, so a failure leaves that saved value unset
            ' without stopping the others, and the depth is incremented regardless.
            If _callAudioModeDepth = 0 Then
                Try
                    _previousLatencyMode = GCSettings.LatencyMode
                    GCSettings.LatencyMode = GCLatencyMode.SustainedLowLatency
                Catch
                End Try
                Try
                    Dim currentMinWorkerThreads, currentMinCompletionPortThreads As Integer
                    ThreadPool.GetMinThreads(currentMinWorkerThreads, currentMinCompletionPortThreads)
                    _previousMinWorkerThreads = currentMinWorkerThreads
                    _previousMinCompletionPortThreads = currentMinCompletionPortThreads

                    ' Minimums are only ever raised. With a current worker minimum of 4 and a
                    ' setting of 16, the target is 16; with a setting of 2 it stays 4.
                    ' SetMinThreads is skipped when neither value changes.
                    Dim targetWorkers = Math.Max(currentMinWorkerThreads, AppSettings.AudioMinThreadPoolWorkers)
                    Dim targetIo = Math.Max(currentMinCompletionPortThreads, AppSettings.AudioMinThreadPoolIoThreads)
                    If targetWorkers <> currentMinWorkerThreads OrElse targetIo <> currentMinCompletionPortThreads Then
                        ThreadPool.SetMinThreads(targetWorkers, targetIo)
                    End If
                Catch
                End Try
                Try
                    Using proc = Process.GetCurrentProcess()
                        ' The class is saved before any change. With the High setting, any class
                        ' other than High or RealTime (Idle or BelowNormal included) becomes High.
                        ' Without it, only Normal is raised, to AboveNormal.
                        _previousPriorityClass = proc.PriorityClass
                        ' Raise to High so the audio thread competes with UI thread for CPU
                        ' time without going to Realtime which starves input processing on 2-core CPUs
                        If AppSettings.AudioRaiseProcessPriorityHigh Then
                            If proc.PriorityClass <> ProcessPriorityClass.High AndAlso
                               proc.PriorityClass <> ProcessPriorityClass.RealTime Then
                                proc.PriorityClass = ProcessPriorityClass.High
                            End If
                        ElseIf proc.PriorityClass = ProcessPriorityClass.Normal Then
                            proc.PriorityClass = ProcessPriorityClass.AboveNormal
                        End If
                    End Using
                Catch
                End Try
            End If
            _callAudioModeDepth += 1
        End Sub

        ''' <summary>
        ''' Ignores calls at depth zero and restores only when the depth drops back to zero. For
        ''' example, two calls take the depth to 2; the first release leaves 1 and changes nothing,
        ''' and the second restores. Each Finally clears its saved value even if restoring throws,
        ''' so the next first entry saves fresh values.
        ''' </summary>
        Private Sub ExitCallAudioModeLocked()
            If _callAudioModeDepth <= 0 Then Return
            _callAudioModeDepth -= 1
            If _callAudioModeDepth > 0 Then Return

            Try
                If _previousLatencyMode.HasValue Then
                    GCSettings.LatencyMode = _previousLatencyMode.Value
                End If
            Catch
            Finally
                _previousLatencyMode = Nothing
            End Try
            Try
                If _previousMinWorkerThreads.HasValue AndAlso _previousMinCompletionPortThreads.HasValue Then
                    ThreadPool.SetMinThreads(_previousMinWorkerThreads.Value, _previousMinCompletionPortThreads.Value)
                End If
            Catch
            Finally
                _previousMinWorkerThreads = Nothing
                _previousMinCompletionPortThreads = Nothing
            End Try
            Try
                If _previousPriorityClass.HasValue Then
                    Using proc = Process.GetCurrentProcess()
                        proc.PriorityClass = _previousPriorityClass.Value
                    End Using
                End If
            Catch
            Finally
                _previousPriorityClass = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Under the lock, collects the tracked endpoints plus the active one (added once even if
        ''' it is also tracked), clears the state and unwinds one depth level per tracked endpoint.
        ''' It then disposes each endpoint outside the lock. With disposing False, only the flag is
        ''' set.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _disposed Then
                If disposing Then
                    Dim disposableEndPoints As New List(Of WindowsAudioEndPoint)()
                    SyncLock _audioLock
                        Dim ownedCallCount = _endPoints.Count
                        disposableEndPoints.AddRange(_endPoints)
                        _endPoints.Clear()
                        If _audioEndPoint IsNot Nothing AndAlso Not disposableEndPoints.Contains(_audioEndPoint) Then
                            disposableEndPoints.Add(_audioEndPoint)
                        End If
                        _audioEndPoint = Nothing
                        For i = 1 To ownedCallCount
                            ExitCallAudioModeLocked()
                        Next
                    End SyncLock

                    For Each endPoint In disposableEndPoints
                        Try
                            Dim disposable = TryCast(endPoint, IDisposable)
                            If disposable IsNot Nothing Then
                                disposable.Dispose()
                            End If
                        Catch
                        End Try
                    Next
                End If

                _disposed = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' When useDefaultMicrophone is True, the endpoint receives microphone -1 while the bundle
        ''' still reports the stored index as requested, so callers can see that the fallback was
        ''' used.
        ''' </summary>
        Private Async Function CreateMediaSessionBundleAsync(useDefaultMicrophone As Boolean) As System.Threading.Tasks.Task(Of MediaSessionBundle)
            Dim speaker As Integer = If(_spkIndex >= 0, _spkIndex, -1)
            Dim requestedMicrophone As Integer = If(_micIndex >= 0, _micIndex, -1)

            ' Most installations should use Windows' default input device for WebRTC
            ' comfort-noise / workaround isolation. Keeping the selected microphone only
            ' as a fallback preserves the manual device selector without forcing device 0
            ' on installations where that is reported as a physical mic.
            Dim microphone As Integer = If(useDefaultMicrophone, -1, requestedMicrophone)

            Dim encoder As New AudioEncoder(False, False)
            Dim endPoint = New WindowsAudioEndPoint(encoder, speaker, microphone, False, False)
            RestrictAudioFormats(endPoint)
            Dim session As VoIPMediaSession = Nothing
            Dim endPointTracked = False

            ' The endpoint is tracked and call mode is entered only after the session exists and
            ' is configured, so a failed factory call never changes the depth.
            Try
                session = Await _mediaSessionFactory.CreateAsync(endPoint.ToMediaEndPoints()).ConfigureAwait(False)
                ' The configured external device is physical telephony hardware that can
                ' send legitimate RTP before jittery handset/network media is perfectly
                ' SSRC-stable. Do not let the phone-call RTP guard drop that receive path.
                session.AcceptRtpFromAny = True
                ConfigureAudioRtpBuffer(session)

                SyncLock _audioLock
                    _endPoints.Add(endPoint)
                    EnterCallAudioModeLocked()
                    endPointTracked = True
                End SyncLock

                Return New MediaSessionBundle With {
                    .Session = session,
                    .EndPoint = endPoint,
                    .RequestedMicrophoneIndex = requestedMicrophone,
                    .EffectiveMicrophoneIndex = microphone,
                    .EffectiveSpeakerIndex = speaker,
                    .DefaultMicrophoneFallbackUsed = useDefaultMicrophone
                }
            Catch
                ' The session is disposed first. If the endpoint was already tracked,
                ' ReleaseEndPoint untracks it, unwinds its depth level and disposes it; otherwise
                ' it is disposed directly. The original exception is then rethrown.
                Try
                    session?.Dispose()
                Catch
                End Try
                If endPointTracked Then
                    ReleaseEndPoint(endPoint)
                Else
                    Try
                        Dim disposable = TryCast(endPoint, IDisposable)
                        disposable?.Dispose()
                    Catch
                    End Try
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Starts only the active endpoint, not the tracked call endpoints; failures are reported
        ''' through ErrorOccurred instead of being thrown.
        ''' </summary>
        Public Async Function StartAudioAsync() As Task
            Try
                If _audioEndPoint IsNot Nothing Then
                    Await _audioEndPoint.Start()
                End If
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, "Audio Start Error: " & ex.Message)
            End Try
        End Function

        Public Async Function StopAudioAsync() As Task
            Try
                Dim endPointsToClose As New List(Of WindowsAudioEndPoint)()

                ' Collects every tracked endpoint plus the active one and empties both, calling
                ' ExitCallAudioModeLocked once per collected endpoint. It then closes and disposes
                ' each endpoint outside the lock, and a failed close does not stop the disposal or
                ' the remaining endpoints.
                SyncLock _audioLock
                    If _endPoints.Count > 0 OrElse _audioEndPoint IsNot Nothing Then
                        endPointsToClose.AddRange(_endPoints)
                        _endPoints.Clear()
                        If _audioEndPoint IsNot Nothing AndAlso Not endPointsToClose.Contains(_audioEndPoint) Then
                            endPointsToClose.Add(_audioEndPoint)
                        End If
                        _audioEndPoint = Nothing
                        For i = 1 To endPointsToClose.Count
                            ExitCallAudioModeLocked()
                        Next
                    End If
                End SyncLock

                For Each endPoint In endPointsToClose
                    Try
                        Await endPoint.Close()
                    Catch
                    End Try
                    Try
                        Dim disposable = TryCast(endPoint, IDisposable)
                        If disposable IsNot Nothing Then
                            disposable.Dispose()
                        End If
                    Catch
                    End Try
                Next

                ' Mute is cleared without raising MuteChanged.
                _isMuted = False
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, "Audio Stop Error: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Does nothing without an active endpoint. The flag flips only after the pause or resume
        ''' succeeds, and MuteChanged carries the new state.
        ''' </summary>
        Public Async Function ToggleMuteAsync() As Task
            Try
                If _audioEndPoint IsNot Nothing Then
                    If _isMuted Then
                        Await _audioEndPoint.ResumeAudio()
                        _isMuted = False
                    Else
                        Await _audioEndPoint.PauseAudio()
                        _isMuted = True
                    End If
                    RaiseEvent MuteChanged(Me, _isMuted)
                End If
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, "Mute Error: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Unlike ToggleMuteAsync, this skips both the device call and the event when the requested
        ''' state already holds, so repeating a request is harmless.
        ''' </summary>
        Public Async Function SetMuteAsync(muted As Boolean) As Task
            Try
                If _audioEndPoint IsNot Nothing AndAlso _isMuted <> muted Then
                    If muted Then
                        Await _audioEndPoint.PauseAudio()
                    Else
                        Await _audioEndPoint.ResumeAudio()
                    End If
                    _isMuted = muted
                    RaiseEvent MuteChanged(Me, _isMuted)
                End If
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, "Mute Error: " & ex.Message)
            End Try
        End Function

    End Class
End Namespace
