' Records a call into a stereo FLAC file, with local audio on channel 0 and remote audio on
' channel 1. Encoded frames from the endpoint's outgoing source and the media session's received
' audio are copied into one bounded queue. One background task decodes them into per-side 8 kHz
' sample queues, and a second task pairs the two sides into fixed 160-sample stereo blocks for the
' FLAC writer. CallRecordingService maps call keys to sessions, builds a dated file path, and on
' stop records the duration, waits for the session to drain and close its file, then disposes it.
Imports System.Collections.Concurrent
Imports System.IO
Imports SIPSorcery
Imports SIPSorcery.Media
Imports SIPSorceryMedia.Abstractions
Imports SIPSorceryMedia.Windows
Imports FlacBox
Imports System.Threading
Namespace Services


    ''' <summary>
    ''' The constructor opens the file and starts both tasks at once. StopRecordingAsync is what
    ''' ends the FLAC stream and closes the file, so it must run before Dispose, which releases only
    ''' the queues, the event and the encoder.
    ''' </summary>
    Class RecordingSession
        Implements IDisposable

        Private Const TargetSampleRate As Integer = 8000
        Private Const TargetBitsPerSample As Integer = 16
        Private Const TargetChannels As Integer = 2
        ''' <summary>
        ''' 160 samples at 8000 Hz make each FLAC block 20 ms long.
        ''' </summary>
        Private Const BlockSamples As Integer = 160

        ''' <summary>
        ''' Decoded samples per side, already at TargetSampleRate. The writer always takes them in
        ''' equal numbers so the two channels stay aligned in time.
        ''' </summary>
        Private ReadOnly _localQueue As New ConcurrentQueue(Of Short)()
        Private ReadOnly _remoteQueue As New ConcurrentQueue(Of Short)()
        ''' <summary>
        ''' Bounded at 5000 frames. TryAdd without a timeout drops a frame when the queue is full,
        ''' so the audio event callers never block.
        ''' </summary>
        Private ReadOnly _frameQueue As New BlockingCollection(Of PendingRecordingFrame)(New ConcurrentQueue(Of PendingRecordingFrame)(), 5000)
        Private ReadOnly _dataReady As New Threading.AutoResetEvent(False)
        Private ReadOnly _decodeTask As Task
        Public Sub AddRemoteFrame(frame As EncodedAudioFrame)
            EnqueueFrame(isLocal:=False, frame:=frame)
        End Sub
        Private ReadOnly _writerTask As Task
        Private ReadOnly _writer As FlacWriter
        Private ReadOnly _stream As FileStream
        Private ReadOnly _audioEndPoint As WindowsAudioEndPoint
        Private ReadOnly _mediaSession As VoIPMediaSession

        Private ReadOnly _audioEncoder As AudioEncoder
        ''' <summary>
        ''' Set only after the decode task has finished or its wait has timed out. From then on
        ''' EnqueueFrame ignores frames and WriterLoop can finish.
        ''' </summary>
        Private _stopRequested As Boolean = False
        ''' <summary>
        ''' Interlocked guard: only the first StopRecordingAsync call does the shutdown work, and
        ''' later calls return at once.
        ''' </summary>
        Private _stopOnce As Integer = 0
        Private _disposed As Boolean = False
        Public ReadOnly Property Info As RecordingInfo

        ''' <summary>
        ''' FileMode.Create overwrites any existing file at that path. The header is written before
        ''' the handlers are attached, so frames that arrive before the tasks start simply wait in
        ''' _frameQueue.
        ''' </summary>
        Public Sub New(info As RecordingInfo, mediaSession As VoIPMediaSession, audioEndPoint As WindowsAudioEndPoint)
            _Info = info
            _mediaSession = mediaSession
            _audioEndPoint = audioEndPoint
            _audioEncoder = New AudioEncoder(False, False)
            _stream = New FileStream(info.FilePath, FileMode.Create, FileAccess.Write, FileShare.Read)
            _writer = New FlacWriter(_stream)
            ' Every block has exactly BlockSamples samples. Frame sizes and the total sample count
            ' are given as 0, meaning unknown.
            Dim streamInfo As New FlacStreaminfo With {
                .MinBlockSize = BlockSamples,
                .MaxBlockSize = BlockSamples,
                .MinFrameSize = 0,
                .MaxFrameSize = 0,
                .SampleRate = TargetSampleRate,
                .ChannelsCount = TargetChannels,
                .BitsPerSample = TargetBitsPerSample,
                .TotalSampleCount = 0
            }
            _writer.StartStream(streamInfo)

            If _audioEndPoint IsNot Nothing Then
                AddHandler _audioEndPoint.OnAudioSourceEncodedFrameReady, AddressOf AddLocalFrame
            End If
            If _mediaSession IsNot Nothing Then
                AddHandler _mediaSession.OnAudioFrameReceived, AddressOf AddRemoteFrame
            End If

            _decodeTask = Task.Run(AddressOf DecodeLoop)
            _writerTask = Task.Run(AddressOf WriterLoop)
        End Sub

        Public Sub AddLocalFrame(frame As EncodedAudioFrame)
            EnqueueFrame(isLocal:=True, frame:=frame)
        End Sub

        ''' <summary>
        ''' The bytes are copied so the queued frame does not share the caller's array. The Catch
        ''' covers an add that races with CompleteAdding or disposal.
        ''' </summary>
        Private Sub EnqueueFrame(isLocal As Boolean, frame As EncodedAudioFrame)
            If frame Is Nothing OrElse frame.EncodedAudio Is Nothing OrElse frame.EncodedAudio.Length = 0 OrElse _stopRequested OrElse _frameQueue.IsAddingCompleted Then
                Return
            End If

            Dim encodedCopy(frame.EncodedAudio.Length - 1) As Byte
            Buffer.BlockCopy(frame.EncodedAudio, 0, encodedCopy, 0, frame.EncodedAudio.Length)

            Try
                Call _frameQueue.TryAdd(New PendingRecordingFrame With {.IsLocal = isLocal, .AudioFormat = frame.AudioFormat, .EncodedAudio = encodedCopy})
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The only consumer of _frameQueue. The loop ends once adding is completed and the queue
        ''' is empty, and any exception also ends it quietly.
        ''' </summary>
        Private Sub DecodeLoop()
            Try
                For Each queuedFrame In _frameQueue.GetConsumingEnumerable()
                    DecodeQueuedFrame(queuedFrame)
                Next
            Catch
            End Try
        End Sub

        Private Sub DecodeQueuedFrame(frame As PendingRecordingFrame)
            If frame Is Nothing OrElse frame.EncodedAudio Is Nothing OrElse frame.EncodedAudio.Length = 0 Then
                Return
            End If

            Dim pcmSamples() As Short = Nothing
            Try
                ' The lock keeps one decode call on the shared encoder at a time.
                SyncLock _audioEncoder
                    pcmSamples = _audioEncoder.DecodeAudio(frame.EncodedAudio, frame.AudioFormat)
                End SyncLock
            Catch
                Return
            End Try

            If pcmSamples Is Nothing OrElse pcmSamples.Length = 0 Then
                Return
            End If

            Dim sampleRate = GetFormatClockRate(frame.AudioFormat)
            Dim targetQueue = If(frame.IsLocal, _localQueue, _remoteQueue)
            EnqueueSamples(targetQueue, sampleRate, pcmSamples)
        End Sub

        Private Sub EnqueueSamples(targetQueue As ConcurrentQueue(Of Short), sampleRate As Integer, samples() As Short)
            If samples Is Nothing OrElse samples.Length = 0 Then Return

            ' Example: a 48000 Hz frame of 960 samples becomes 160 samples before it is queued.
            Dim outputSamples = If(sampleRate = TargetSampleRate, samples, Resample(samples, sampleRate, TargetSampleRate))
            For Each sample In outputSamples
                targetQueue.Enqueue(sample)
            Next
            ' Wakes WriterLoop early instead of letting it wait out its 50 ms timeout.
            _dataReady.Set()
        End Sub

        ''' <summary>
        ''' Prefers ClockRate, then RtpClockRate, then assumes 8000 Hz. The result is therefore
        ''' always positive.
        ''' </summary>
        Private Function GetFormatClockRate(format As AudioFormat) As Integer
            If format.ClockRate > 0 Then Return format.ClockRate
            If format.RtpClockRate > 0 Then Return format.RtpClockRate
            Return TargetSampleRate
        End Function

        ''' <summary>
        ''' Picks one nearby source sample per output sample, with no filtering. Example: 16000 to
        ''' 8000 Hz gives a step of 2.0, so 320 samples become 160, taken from indexes 0, 2, …, 318.
        ''' CInt rounds to nearest, half to even, and Exit For stops if rounding reaches past the
        ''' end. Math.Max keeps at least one sample: 3 samples at 48000 Hz give Floor(0.5) = 0, so
        ''' index 0 is returned.
        ''' </summary>
        Private Function Resample(samples() As Short, inputRate As Integer, outputRate As Integer) As Short()
            If inputRate <= 0 OrElse inputRate = outputRate Then
                Return samples
            End If

            Dim sourceStep As Double = inputRate / outputRate
            Dim outputLength = Math.Max(1, CInt(Math.Floor(samples.Length / sourceStep)))
            Dim resampled(outputLength - 1) As Short
            For i As Integer = 0 To outputLength - 1
                Dim sourceIndex = CInt(i * sourceStep)
                If sourceIndex >= samples.Length Then Exit For
                resampled(i) = samples(sourceIndex)
            Next

            Return resampled
        End Function

        Private Sub WriterLoop()
            Do
                ' The 50 ms timeout makes the loop re-check the stop flag even when no data signal
                ' arrives. Once stopping, a pass also writes the partial remainder, so the queues
                ' empty and the loop ends.
                _dataReady.WaitOne(50)
                WriteAvailableBlocks(_stopRequested)
            Loop While Not _stopRequested OrElse Not _localQueue.IsEmpty OrElse Not _remoteQueue.IsEmpty

            ' One last flush pass with padding, for samples that arrived after the loop's final
            ' check.
            WriteAvailableBlocks(True)
        End Sub

        ''' <summary>
        ''' First writes as many full blocks as both queues can fill together. Example: 400 local
        ''' and 250 remote samples give 250 \ 160 = 1 block, leaving 240 and 90. Without flush it
        ''' stops there. With flush, the next pass writes 160 samples, where remote runs out after
        ''' 90 and is filled with zeros. A final pass writes the last 80 local samples padded with
        ''' silence, and then both queues are empty. Counts are snapshots, so samples decoded
        ''' meanwhile are picked up on later passes.
        ''' </summary>
        Private Sub WriteAvailableBlocks(flush As Boolean)
            Do
                Dim localCount = _localQueue.Count
                Dim remoteCount = _remoteQueue.Count
                Dim possibleBlocks = Math.Min(localCount, remoteCount) \ BlockSamples
                If possibleBlocks > 0 Then
                    For blockIndex = 1 To possibleBlocks
                        WriteBlock(BlockSamples)
                    Next
                Else
                    If Not flush OrElse (localCount <= 0 AndAlso remoteCount <= 0) Then
                        Exit Do
                    End If
                    Dim sampleCount = Math.Min(BlockSamples, Math.Max(localCount, remoteCount))
                    WriteBlock(sampleCount, pad:=True)
                End If
            Loop
        End Sub

        ''' <summary>
        ''' A side whose queue runs dry gets zeros. The arrays start zeroed, so every call writes a
        ''' full BlockSamples stereo frames, and unfilled positions are silence.
        ''' </summary>
        Private Sub WriteBlock(sampleCount As Integer, Optional pad As Boolean = False)
            Dim localBlock(BlockSamples - 1) As Short
            Dim remoteBlock(BlockSamples - 1) As Short
            For i = 0 To BlockSamples - 1
                Dim remoteSample As Short = 0
                Dim localSample As Short = 0
                If i < sampleCount Then
                    If Not _remoteQueue.TryDequeue(remoteSample) Then remoteSample = 0
                    If Not _localQueue.TryDequeue(localSample) Then localSample = 0
                ElseIf Not pad Then
                    Exit For
                End If
                localBlock(i) = localSample
                remoteBlock(i) = remoteSample
            Next

            ' Interleaved as local then remote, so channel 0 is local and channel 1 is remote. The
            ' values are widened to Int32 for WriteSamples.
            Dim interleaved(BlockSamples * 2 - 1) As Int32
            For i = 0 To BlockSamples - 1
                Dim sampleIndex = i * 2
                interleaved(sampleIndex) = localBlock(i)
                interleaved(sampleIndex + 1) = remoteBlock(i)
            Next

            ' Shares the lock with EndStream and Close in StopRecordingAsync.
            SyncLock _writer
                _writer.WriteSamples(interleaved)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The order matters. Handlers are removed first, so no new frames arrive. CompleteAdding
        ''' then lets DecodeLoop drain and exit. Only after that wait, capped at 5 s, is the stop
        ''' flag raised, so the writer's flush pass sees every decoded sample. The writer gets up to
        ''' 5 s too, and then the stream is ended and the file closed.
        ''' </summary>
        Public Async Function StopRecordingAsync() As Task
            If Interlocked.Exchange(_stopOnce, 1) = 1 Then
                Return
            End If

            If _audioEndPoint IsNot Nothing Then
                RemoveHandler _audioEndPoint.OnAudioSourceEncodedFrameReady, AddressOf AddLocalFrame
            End If
            If _mediaSession IsNot Nothing Then
                RemoveHandler _mediaSession.OnAudioFrameReceived, AddressOf AddRemoteFrame
            End If
            Try
                _frameQueue.CompleteAdding()
            Catch
            End Try

            Try
                Await Task.WhenAny(_decodeTask, Task.Delay(5000)).ConfigureAwait(False)
            Catch
            End Try

            _stopRequested = True
            ' Wakes the writer now, so it sees the flag without waiting out its timeout.
            _dataReady.Set()
            Try
                Await Task.WhenAny(_writerTask, Task.Delay(5000)).ConfigureAwait(False)
            Catch
            End Try
            SyncLock _writer
                Try : _writer.EndStream() : Catch : End Try
                Try : _writer.Close() : Catch : End Try
            End SyncLock
            Try : _stream.Dispose() : Catch : End Try
        End Function

        ''' <summary>
        ''' Blocks the calling thread until the whole shutdown completes.
        ''' </summary>
        Public Sub StopRecording()
            StopRecordingAsync().GetAwaiter().GetResult()
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _disposed Then
                If disposing Then
                    Try : _frameQueue.Dispose() : Catch : End Try
                    _dataReady.Dispose()

                    Try : _audioEncoder.Dispose() : Catch : End Try
                End If
                _disposed = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' One copied encoded frame, plus which side of the call it came from.
        ''' </summary>
        Private Class PendingRecordingFrame
            Public Property IsLocal As Boolean
            Public Property AudioFormat As AudioFormat
            Public Property EncodedAudio As Byte()
        End Class
    End Class



    ''' <summary>
    ''' Active sessions, keyed by call key and compared case-insensitively.
    ''' </summary>
    Public Class CallRecordingService

        Private ReadOnly _sessions As New ConcurrentDictionary(Of String, RecordingSession)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Returns the key the session is stored under, or Nothing if either media object is
        ''' missing or the key is already taken. A blank key is replaced by a new GUID in "N" form.
        ''' Files go to RecordingsRoot\yyyyMMdd\, and the GUID in the file name keeps two calls
        ''' started in the same millisecond apart.
        ''' </summary>
        Public Function StartRecording(callKey As String, direction As String, number As String, startedAt As DateTime,
                                       mediaSession As VoIPMediaSession, audioEndPoint As WindowsAudioEndPoint,
                                       sipCallId As String) As String
            If audioEndPoint Is Nothing OrElse mediaSession Is Nothing Then
                Return Nothing
            End If
            If String.IsNullOrWhiteSpace(callKey) Then callKey = Guid.NewGuid().ToString("N")

            Dim dateFolder = Path.Combine(AppSettings.RecordingsRoot, startedAt.ToString("yyyyMMdd"))
            Directory.CreateDirectory(dateFolder)

            Dim fileName = $"call_{startedAt:yyyyMMdd_HHmmss_fff}_{Guid.NewGuid():N}.flac"
            Dim filePath = Path.Combine(dateFolder, fileName)

            Dim info As New RecordingInfo With {
                .FilePath = filePath,
                .StartedAt = startedAt,
                .Direction = direction,
                .Number = number,
                .DurationSeconds = 0,
                .SipCallId = sipCallId
            }

            ' Recording starts inside this constructor, before the key is checked.
            Dim session As New RecordingSession(info, mediaSession, audioEndPoint)
            ' A key already in use is refused. The session just built is stopped, disposed and its
            ' file deleted, and Nothing is returned.
            If Not _sessions.TryAdd(callKey, session) Then
                session.StopRecording()
                session.Dispose()
                Try : File.Delete(filePath) : Catch : End Try
                Return Nothing
            End If
            Return callKey
        End Function

        ''' <summary>
        ''' Synchronous wrapper around StopRecordingAsync that blocks the caller.
        ''' </summary>
        Public Function StopRecording(callKey As String, duration As TimeSpan?) As RecordingInfo
            Return StopRecordingAsync(callKey, duration).GetAwaiter().GetResult()
        End Function

        ''' <summary>
        ''' The session is removed before it is stopped, so a second stop for the same key returns
        ''' Nothing. A negative duration is stored as 0, and with no duration the 0 set at start
        ''' remains. The info is returned only after the file is closed and the session disposed.
        ''' </summary>
        Public Async Function StopRecordingAsync(callKey As String, duration As TimeSpan?) As Task(Of RecordingInfo)
            If String.IsNullOrWhiteSpace(callKey) Then Return Nothing

            Dim session As RecordingSession = Nothing
            If Not _sessions.TryRemove(callKey, session) Then Return Nothing

            Dim info = session.Info
            If duration.HasValue Then
                info.DurationSeconds = Math.Max(0.0, duration.Value.TotalSeconds)
            End If
            Await session.StopRecordingAsync().ConfigureAwait(False)
            session.Dispose()
            Return info
        End Function
    End Class

End Namespace
