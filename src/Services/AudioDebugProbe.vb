' Logs timing diagnostics for one call's audio. It subscribes to the local capture endpoint's
' encoded-frame event and to the media session's received-frame and RTP events, then writes
' key=value lines through a caller-supplied logger. Callers mark lifecycle points (answered, audio
' start requested, audio started), and each frame or packet line then reports the elapsed
' milliseconds since those points. Event handlers update shared counters and timestamps under one
' lock and collect their lines, which are written only after the lock is released. Per-event
' warning lines are capped, while totals keep counting and are reported once in Dispose, which
' also detaches the handlers.
Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Net
Imports System.Threading
Imports SIPSorcery.Media
Imports SIPSorcery.Net
Imports SIPSorceryMedia.Windows

Namespace Services

    ''' <summary>
    ''' Instances are single-use: after Dispose the handlers are detached and any late callback
    ''' returns at once without changing the counts.
    ''' </summary>
    Friend Class AudioDebugProbe
        Implements IDisposable

        ''' <summary>
        ''' Intervals strictly longer than this many milliseconds between consecutive frames or RTP
        ''' packets are reported as gaps, so exactly 50 ms is not a gap.
        ''' </summary>
        Private Const GapWarningMs As Double = 50
        ''' <summary>
        ''' Separate caps for local and remote frame gap lines; the warning counters only rise when
        ''' a line is logged, so they stop at the cap.
        ''' </summary>
        Private Const MaxGapWarningsPerDirection As Integer = 20
        ''' <summary>
        ''' Same kind of cap for RTP arrival-time gaps, with its own counter.
        ''' </summary>
        Private Const MaxRtpGapWarnings As Integer = 30
        ''' <summary>
        ''' Only the first sequence discontinuity gets its own line; later ones still raise the
        ''' sequence warning count and the max gap reported at dispose.
        ''' </summary>
        Private Const MaxRtpSeqDetailLogs As Integer = 1

        Private ReadOnly _callId As String
        Private ReadOnly _direction As String
        Private ReadOnly _number As String
        Private ReadOnly _audioEndPoint As WindowsAudioEndPoint
        Private ReadOnly _mediaSession As VoIPMediaSession
        Private ReadOnly _log As Action(Of String)
        Private ReadOnly _createdAtUtc As DateTime = DateTime.UtcNow
        Private ReadOnly _syncRoot As New Object
        ''' <summary>
        ''' Lifecycle timestamps stay Nothing until the matching Mark call, and while Nothing the
        ''' matching since_ field is left out of messages.
        ''' </summary>
        Private _answeredAtUtc As DateTime?
        Private _audioStartRequestedAtUtc As DateTime?
        Private _audioStartedAtUtc As DateTime?
        Private _firstLocalAtUtc As DateTime?
        Private _firstRemoteAtUtc As DateTime?
        Private _lastLocalAtUtc As DateTime?
        Private _lastRemoteAtUtc As DateTime?
        ''' <summary>
        ''' Nothing until the first audio RTP packet arrives, which is what makes that packet
        ''' produce the first-remote-rtp line.
        ''' </summary>
        Private _lastRemoteRtpAtUtc As DateTime?
        ''' <summary>
        ''' Sequence number of the previous audio packet, used to compute the next expected number.
        ''' </summary>
        Private _lastRemoteRtpSeq As UShort?
        Private _localFrameCount As Long
        Private _remoteFrameCount As Long
        Private _remoteRtpPacketCount As Long
        Private _localGapWarnings As Integer
        Private _remoteGapWarnings As Integer
        Private _remoteRtpGapWarnings As Integer
        Private _remoteRtpSeqWarnings As Integer
        Private _remoteRtpSeqDetailLogs As Integer
        Private _remoteRtpSeqMaxGap As Integer
        ''' <summary>
        ''' Integer rather than Boolean so Interlocked.Exchange and Volatile.Read can operate on it;
        ''' 1 means disposed.
        ''' </summary>
        Private _disposed As Integer = 0

        Public Sub New(callId As String,
                       direction As String,
                       number As String,
                       audioEndPoint As WindowsAudioEndPoint,
                       mediaSession As VoIPMediaSession,
                       logger As Action(Of String))

            ' Blank or whitespace identifiers become "-", so every log prefix has a value in each
            ' slot.
            _callId = If(String.IsNullOrWhiteSpace(callId), "-", callId)
            _direction = If(String.IsNullOrWhiteSpace(direction), "-", direction)
            _number = If(String.IsNullOrWhiteSpace(number), "-", number)
            _audioEndPoint = audioEndPoint
            _mediaSession = mediaSession
            _log = logger

            ' Each subscription is optional: a null endpoint or session leaves that stream
            ' unobserved, and Dispose checks the same fields before unsubscribing.
            If _audioEndPoint IsNot Nothing Then
                AddHandler _audioEndPoint.OnAudioSourceEncodedFrameReady, AddressOf OnLocalAudioFrame
            End If

            If _mediaSession IsNot Nothing Then
                AddHandler _mediaSession.OnAudioFrameReceived, AddressOf OnRemoteAudioFrame
                AddHandler _mediaSession.OnRtpPacketReceived, AddressOf OnRtpPacketReceived
            End If

            Write($"created endpoint={If(_audioEndPoint Is Nothing, "none", "ok")} media={If(_mediaSession Is Nothing, "none", "ok")} {DescribeMediaState()}")
        End Sub

        ''' <summary>
        ''' Logs free text with the standard prefix but records no timestamp, unlike the other Mark
        ''' methods.
        ''' </summary>
        Public Sub MarkStage(stage As String)
            Write(stage)
        End Sub

        Public Sub MarkAnswered()
            ' The lock is needed because the frame and RTP handlers read this field on media
            ' threads while building messages; a repeated call overwrites the earlier time.
            SyncLock _syncRoot
                _answeredAtUtc = DateTime.UtcNow
            End SyncLock
            Write("answered")
        End Sub

        Public Sub MarkAudioStartRequested()
            SyncLock _syncRoot
                _audioStartRequestedAtUtc = DateTime.UtcNow
            End SyncLock
            Write("audio-start-requested")
        End Sub

        Public Sub MarkAudioStarted()
            SyncLock _syncRoot
                _audioStartedAtUtc = DateTime.UtcNow
            End SyncLock
            Write("audio-started")
        End Sub

        ''' <summary>
        ''' Both frame handlers go through OnFrame, which uses the direction string to choose which
        ''' counters to update.
        ''' </summary>
        Private Sub OnLocalAudioFrame(frame As SIPSorceryMedia.Abstractions.EncodedAudioFrame)
            OnFrame("local", frame)
        End Sub

        Private Sub OnRemoteAudioFrame(frame As SIPSorceryMedia.Abstractions.EncodedAudioFrame)
            OnFrame("remote", frame)
        End Sub

        Private Sub OnRtpPacketReceived(remoteEndPoint As IPEndPoint,
                                        mediaType As SDPMediaTypesEnum,
                                        packet As RTPPacket)

            ' Checked before any work, so callbacks that arrive after Dispose are ignored.
            If Volatile.Read(_disposed) = 1 Then
                Return
            End If

            ' Null packets and RTP for other media types on the same session are skipped.
            If packet Is Nothing OrElse mediaType <> SDPMediaTypesEnum.audio Then
                Return
            End If

            Dim atUtc As DateTime = DateTime.UtcNow
            Dim sequenceNumber As UShort = packet.Header.SequenceNumber
            Dim payloadLength As UInteger = 0UI

            ' If reading the payload length throws, the line is still built with payload=0.
            Try
                payloadLength = packet.GetPayloadLength()
            Catch
            End Try

            ' Lines are built under the lock but written after it is released, so the logger never
            ' runs while the lock is held.
            Dim messages As New List(Of String)

            SyncLock _syncRoot
                _remoteRtpPacketCount += 1

                ' The first packet only sets the baseline; timing gaps are measured from the
                ' second packet on.
                If _lastRemoteRtpAtUtc Is Nothing Then
                    messages.Add(BuildRtpMessage("first-remote-rtp",
                                                 atUtc,
                                                 remoteEndPoint,
                                                 sequenceNumber,
                                                 payloadLength,
                                                 Nothing,
                                                 Nothing))
                Else
                    Dim gap As TimeSpan = atUtc - _lastRemoteRtpAtUtc.Value
                    ' Example: packets at 0 ms and 65 ms give a 65 ms gap, above 50, so a
                    ' remote-rtp-gap line is added until 30 such lines have been logged.
                    If gap.TotalMilliseconds > GapWarningMs AndAlso
                       _remoteRtpGapWarnings < MaxRtpGapWarnings Then

                        _remoteRtpGapWarnings += 1
                        messages.Add(BuildRtpMessage("remote-rtp-gap",
                                                     atUtc,
                                                     remoteEndPoint,
                                                     sequenceNumber,
                                                     payloadLength,
                                                     gap,
                                                     Nothing))
                    End If
                End If

                If _lastRemoteRtpSeq IsNot Nothing Then
                    ' Adding 1 to the UShort yields an Integer, and masking with 65535 wraps it,
                    ' so after 65535 the expected number is 0 rather than an overflow.
                    Dim expectedSequence As UShort = CUShort((_lastRemoteRtpSeq.Value + 1) And 65535)

                    ' Any mismatch, whether from loss, duplication or reordering, counts as a
                    ' sequence warning.
                    If sequenceNumber <> expectedSequence Then
                        _remoteRtpSeqWarnings += 1
                        Dim sequenceGap As Integer =
                            CalculateForwardSequenceGap(expectedSequence, sequenceNumber)

                        If sequenceGap > _remoteRtpSeqMaxGap Then
                            _remoteRtpSeqMaxGap = sequenceGap
                        End If

                        If _remoteRtpSeqDetailLogs < MaxRtpSeqDetailLogs Then
                            _remoteRtpSeqDetailLogs += 1
                            messages.Add(BuildRtpMessage("remote-rtp-sequence-gap",
                                                         atUtc,
                                                         remoteEndPoint,
                                                         sequenceNumber,
                                                         payloadLength,
                                                         Nothing,
                                                         sequenceGap))
                        End If
                    End If
                End If

                ' Updated for every audio packet, including mismatched ones, so the next
                ' comparison is against the newest arrival.
                _lastRemoteRtpAtUtc = atUtc
                _lastRemoteRtpSeq = sequenceNumber
            End SyncLock

            WriteMessages(messages)
        End Sub

        Private Sub OnFrame(direction As String,
                            frame As SIPSorceryMedia.Abstractions.EncodedAudioFrame)

            If Volatile.Read(_disposed) = 1 Then
                Return
            End If

            If frame Is Nothing Then
                Return
            End If

            Dim atUtc As DateTime = DateTime.UtcNow
            Dim frameBytes As Integer = 0

            ' A failure reading the encoded bytes leaves bytes=0 instead of dropping the frame
            ' from the counts.
            Try
                If frame.EncodedAudio IsNot Nothing Then
                    frameBytes = frame.EncodedAudio.Length
                End If
            Catch
            End Try

            Dim messages As New List(Of String)

            SyncLock _syncRoot
                ' Any direction other than "local" updates the remote counters.
                If direction = "local" Then
                    _localFrameCount += 1

                    ' No gap is measured for the first frame because _lastLocalAtUtc is still
                    ' Nothing at that point.
                    If _firstLocalAtUtc Is Nothing Then
                        _firstLocalAtUtc = atUtc
                        messages.Add(BuildFrameMessage("first-local-frame", atUtc, frameBytes, _localFrameCount, Nothing))
                    End If

                    If _lastLocalAtUtc IsNot Nothing Then
                        Dim gap As TimeSpan = atUtc - _lastLocalAtUtc.Value
                        If gap.TotalMilliseconds > GapWarningMs AndAlso
                           _localGapWarnings < MaxGapWarningsPerDirection Then
                            _localGapWarnings += 1
                            messages.Add(BuildFrameMessage("local-frame-gap", atUtc, frameBytes, _localFrameCount, gap))
                        End If
                    End If

                    _lastLocalAtUtc = atUtc
                Else
                    _remoteFrameCount += 1

                    If _firstRemoteAtUtc Is Nothing Then
                        _firstRemoteAtUtc = atUtc
                        messages.Add(BuildFrameMessage("first-remote-frame", atUtc, frameBytes, _remoteFrameCount, Nothing))
                    End If

                    ' Mirrors the local branch, using the remote counters and their own cap.
                    If _lastRemoteAtUtc IsNot Nothing Then
                        Dim gap As TimeSpan = atUtc - _lastRemoteAtUtc.Value
                        If gap.TotalMilliseconds > GapWarningMs AndAlso
                           _remoteGapWarnings < MaxGapWarningsPerDirection Then
                            _remoteGapWarnings += 1
                            messages.Add(BuildFrameMessage("remote-frame-gap", atUtc, frameBytes, _remoteFrameCount, gap))
                        End If
                    End If

                    _lastRemoteAtUtc = atUtc
                End If
            End SyncLock

            WriteMessages(messages)
        End Sub

        ''' <summary>
        ''' Called only inside the lock, as OnFrame does, because it reads lifecycle timestamps that
        ''' the Mark methods write under the same lock.
        ''' </summary>
        Private Function BuildFrameMessage(stage As String,
                                           atUtc As DateTime,
                                           frameBytes As Integer,
                                           frameCount As Long,
                                           gap As TimeSpan?) As String

            Dim parts As New List(Of String) From {
            $"stage={stage}",
            $"frame={frameCount}",
            $"bytes={frameBytes}",
            $"since_created_ms={ElapsedMs(_createdAtUtc, atUtc)}"
        }

            If _answeredAtUtc IsNot Nothing Then
                parts.Add($"since_answer_ms={ElapsedMs(_answeredAtUtc.Value, atUtc)}")
            End If

            If _audioStartRequestedAtUtc IsNot Nothing Then
                parts.Add($"since_audio_start_requested_ms={ElapsedMs(_audioStartRequestedAtUtc.Value, atUtc)}")
            End If

            If _audioStartedAtUtc IsNot Nothing Then
                parts.Add($"since_audio_started_ms={ElapsedMs(_audioStartedAtUtc.Value, atUtc)}")
            End If

            If gap IsNot Nothing Then
                ' Rounded to one decimal place, so a 65.37 ms gap prints as 65.4.
                parts.Add($"gap_ms={Math.Round(gap.Value.TotalMilliseconds, 1)}")
            End If

            Return String.Join(" ", parts)
        End Function

        ''' <summary>
        ''' Same layout as BuildFrameMessage, plus the packet count (already incremented by the
        ''' caller), sequence number, payload size and remote endpoint; it is also called inside the
        ''' lock.
        ''' </summary>
        Private Function BuildRtpMessage(stage As String,
                                         atUtc As DateTime,
                                         remoteEndPoint As IPEndPoint,
                                         sequenceNumber As UShort,
                                         payloadLength As UInteger,
                                         gap As TimeSpan?,
                                         sequenceGap As Integer?) As String

            Dim parts As New List(Of String) From {
            $"stage={stage}",
            $"rtp_packet={_remoteRtpPacketCount}",
            $"seq={sequenceNumber}",
            $"payload={payloadLength}",
            $"remote_ep={If(remoteEndPoint Is Nothing, "-", remoteEndPoint.ToString())}",
            $"since_created_ms={ElapsedMs(_createdAtUtc, atUtc)}"
        }

            If _answeredAtUtc IsNot Nothing Then
                parts.Add($"since_answer_ms={ElapsedMs(_answeredAtUtc.Value, atUtc)}")
            End If

            If _audioStartRequestedAtUtc IsNot Nothing Then
                parts.Add($"since_audio_start_requested_ms={ElapsedMs(_audioStartRequestedAtUtc.Value, atUtc)}")
            End If

            If _audioStartedAtUtc IsNot Nothing Then
                parts.Add($"since_audio_started_ms={ElapsedMs(_audioStartedAtUtc.Value, atUtc)}")
            End If

            If gap IsNot Nothing Then
                parts.Add($"gap_ms={Math.Round(gap.Value.TotalMilliseconds, 1)}")
            End If

            If sequenceGap IsNot Nothing Then
                parts.Add($"seq_gap={sequenceGap.Value}")
            End If

            Return String.Join(" ", parts)
        End Function

        ''' <summary>
        ''' Counts how many sequence numbers were skipped going forward, modulo 65536. Example:
        ''' expected 100 and actual 103 give 3; expected 65534 and actual 2 give 65536 - 65534 + 2 =
        ''' 4. A packet older than expected, such as 98 when 100 was due, yields 65534.
        ''' </summary>
        Private Shared Function CalculateForwardSequenceGap(expected As UShort,
                                                            actual As UShort) As Integer

            ' Widening to Integer lets the subtraction and the 65536 arithmetic run without UShort
            ' overflow.
            Dim expectedInt As Integer = expected
            Dim actualInt As Integer = actual

            If actualInt >= expectedInt Then
                Return actualInt - expectedInt
            End If

            Return 65536 - expectedInt + actualInt
        End Function

        ''' <summary>
        ''' Builds a snapshot of configuration values and of whether the session's audio stream is
        ''' using a buffer; the constructor logs it once.
        ''' </summary>
        Private Function DescribeMediaState() As String

            Dim parts As New List(Of String) From {
                $"app_version={GetAppVersion()}",
                $"rtp_reorder_buffer_config_enabled={AppSettings.AudioRtpReorderBufferEnabled}",
                $"rtp_reorder_buffer_config_ms={AppSettings.AudioRtpReorderBufferMs}",
                $"audio_priority_high_enabled={AppSettings.AudioRaiseProcessPriorityHigh}",
                $"audio_threadpool_min_workers={AppSettings.AudioMinThreadPoolWorkers}",
                $"audio_threadpool_min_io={AppSettings.AudioMinThreadPoolIoThreads}"
            }

            ' An exception from querying the stream becomes a field naming the exception type, so
            ' the creation line is still written.
            Try
                Dim activeAudioStream = If(_mediaSession Is Nothing,
                                           Nothing,
                                           _mediaSession.AudioStream)

                If activeAudioStream Is Nothing Then
                    parts.Add("audio_stream=none")
                Else
                    parts.Add($"audio_stream_buffer_active={activeAudioStream.UseBuffer()}")
                End If
            Catch ex As Exception
                parts.Add($"audio_stream_buffer_state_error={ex.GetType().Name}")
            End Try

            Return String.Join(" ", parts)
        End Function

        ''' <summary>
        ''' Returns "-" if the assembly version cannot be read, for example when Version is Nothing
        ''' and ToString throws.
        ''' </summary>
        Private Shared Function GetAppVersion() As String
            Try
                Return GetType(AudioDebugProbe).Assembly.GetName().Version.ToString()
            Catch
                Return "-"
            End Try
        End Function

        ''' <summary>
        ''' Rounds to whole milliseconds and is negative if end precedes start.
        ''' </summary>
        Private Function ElapsedMs(startUtc As DateTime,
                                   endUtc As DateTime) As Integer
            Return CInt(Math.Round((endUtc - startUtc).TotalMilliseconds))
        End Function

        ''' <summary>
        ''' Every line carries call, direction and number plus a local wall-clock time, while the
        ''' elapsed values come from UTC. A null logger does nothing, and exceptions from the logger
        ''' are swallowed so they do not reach the media callbacks.
        ''' </summary>
        Private Sub Write(message As String)
            Try
                _log?.Invoke($"AUDIO DEBUG: call={_callId} dir={_direction} number={_number} {message} time={DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}{Environment.NewLine}")
            Catch
            End Try
        End Sub

        Private Sub WriteMessages(messages As List(Of String))
            ' A null or empty list writes nothing.
            If messages Is Nothing OrElse messages.Count = 0 Then Return

            For Each message As String In messages
                Write(message)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Exchange lets only the first Dispose call do the work; later calls return at once.
            If Interlocked.Exchange(_disposed, 1) = 1 Then Return

            ' Each unsubscribe has its own Try, so a failure on the endpoint does not leave the
            ' session handlers attached.
            Try
                If _audioEndPoint IsNot Nothing Then
                    RemoveHandler _audioEndPoint.OnAudioSourceEncodedFrameReady, AddressOf OnLocalAudioFrame
                End If
            Catch
            End Try

            Try
                If _mediaSession IsNot Nothing Then
                    RemoveHandler _mediaSession.OnAudioFrameReceived, AddressOf OnRemoteAudioFrame
                    RemoveHandler _mediaSession.OnRtpPacketReceived, AddressOf OnRtpPacketReceived
                End If
            Catch
            End Try

            Dim summary As String
            ' Counters are read under the lock so the summary is consistent with any handler that
            ' is still finishing.
            SyncLock _syncRoot
                summary =
                    $"disposed local_frames={_localFrameCount} " &
                    $"remote_frames={_remoteFrameCount} " &
                    $"remote_rtp_packets={_remoteRtpPacketCount} " &
                    $"local_gap_warnings={_localGapWarnings} " &
                    $"remote_gap_warnings={_remoteGapWarnings} " &
                    $"remote_rtp_gap_warnings={_remoteRtpGapWarnings} " &
                    $"remote_rtp_seq_warnings={_remoteRtpSeqWarnings} " &
                    $"remote_rtp_seq_detail_logs={_remoteRtpSeqDetailLogs} " &
                    $"remote_rtp_seq_max_gap={_remoteRtpSeqMaxGap}"
            End SyncLock

            Write(summary)
        End Sub

    End Class

End Namespace
