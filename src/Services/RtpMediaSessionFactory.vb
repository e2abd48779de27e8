' Creates VoIP media sessions with retry when the RTP socket cannot be bound, and turns such bind
' failures into a user-facing message. CreateAsync binds on all interfaces. Its first attempt uses
' the configured dedicated port range and later attempts let the OS choose a port.
' IsRtpBindFailure decides which exceptions count as bind failures, for both the retry filter and
' BuildUserFacingError. Every bind failure is logged to the SIP log with the current UDP listener
' count.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.ExceptionServices
Imports SIPSorcery.Media
Imports SIPSorcery.Sys
Imports SIPSorceryMedia.Abstractions

Namespace Services
    Public NotInheritable Class RtpMediaSessionFactory
        ''' <summary>
        ''' Built once from settings and shared by every session created here.
        ''' </summary>
        Private Shared ReadOnly _rtpPortRange As PortRange = New PortRange(
            AppSettings.AudioRtpPortRangeStart,
            AppSettings.AudioRtpPortRangeEnd,
            True)

        ''' <summary>
        ''' Walks the whole InnerException chain, so a bind failure wrapped by the media library is
        ''' still recognized. It matches known message fragments case-insensitively, or socket
        ''' errors for an address in use or access denied. A null exception returns False.
        ''' </summary>
        Public Shared Function IsRtpBindFailure(ex As Exception) As Boolean
            Dim current As Exception = ex
            While current IsNot Nothing
                Dim msg = If(current.Message, "")
                If msg.IndexOf("Failed to create and bind RTP socket", StringComparison.OrdinalIgnoreCase) >= 0 _
                   OrElse msg.IndexOf("Unable to bind socket", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
                Dim se = TryCast(current, SocketException)
                If se IsNot Nothing Then
                    If se.SocketErrorCode = SocketError.AddressAlreadyInUse OrElse
                       se.SocketErrorCode = SocketError.AccessDenied Then
                        Return True
                    End If
                End If
                current = current.InnerException
            End While
            Return False
        End Function

        ''' <summary>
        ''' Bind failures get a fixed localized message asking the user to retry the call or
        ''' restart. Any other error is prefixed text plus the exception message, with "Unknown
        ''' error" when ex is null.
        ''' </summary>
        Public Shared Function BuildUserFacingError(ex As Exception, fallbackPrefix As String) As String
            If IsRtpBindFailure(ex) Then
                Return "Не удалось открыть аудиоканал. Повторите звонок; если ошибка повторится, перезапустите OmniPhone."
            End If
            Return fallbackPrefix & (If(ex?.Message, "Unknown error"))
        End Function

        Private Shared Sub LogBindFailure(attempt As Integer, maxAttempts As Integer, useDedicatedRange As Boolean, ex As Exception)
            Dim udpListeners = GetUdpListenerCount()
            Dim rangeDesc = If(
                useDedicatedRange,
                $"{AppSettings.AudioRtpPortRangeStart}-{AppSettings.AudioRtpPortRangeEnd}",
                "os-dynamic")
            Dim line As String = $"RTP BIND FAILURE: attempt={attempt}/{maxAttempts} bind=0.0.0.0 " &
                $"range={rangeDesc} " &
                $"udp_listeners={udpListeners} error_type={ex.GetType().Name} error={ex.Message}{Environment.NewLine}"
            SipLogWriter.Append(AppSettings.SipLogFile, line)
        End Sub

        ''' <summary>
        ''' Returns -1 when the listener table cannot be read, so logging still completes.
        ''' </summary>
        Private Shared Function GetUdpListenerCount() As Integer
            Try
                Return IPGlobalProperties.GetIPGlobalProperties().GetActiveUdpListeners().Length
            Catch
                Return -1
            End Try
        End Function

        Public Async Function CreateAsync(mediaEndPoints As MediaEndPoints) As Task(Of VoIPMediaSession)
            If mediaEndPoints Is Nothing Then Throw New ArgumentNullException(NameOf(mediaEndPoints))

            ' Clamped to at least one attempt. Example: a setting of 3 tries the dedicated range
            ' once and OS-dynamic ports twice, then rethrows the third failure.
            Dim maxAttempts = Math.Max(1, AppSettings.AudioRtpSessionCreateAttempts)
            For attempt = 1 To maxAttempts
                Dim useDedicatedRange = attempt = 1
                Dim lastBindEx As Exception = Nothing
                Try
                    Dim sessionConfig As New VoIPMediaSessionConfig() With {
                        .MediaEndPoint = mediaEndPoints,
                        .BindAddress = IPAddress.Any,
                        .RtpPortRange = If(
                            useDedicatedRange,
                            _rtpPortRange,
                            Nothing)
                    }
                    Return New VoIPMediaSession(sessionConfig)
                Catch ex As Exception When IsRtpBindFailure(ex)
                    lastBindEx = ex
                End Try

                LogBindFailure(attempt, maxAttempts, useDedicatedRange, lastBindEx)
                If attempt >= maxAttempts Then
                    ' Rethrows the original exception with its stack trace intact rather than
                    ' wrapping it.
                    ExceptionDispatchInfo.Capture(lastBindEx).Throw()
                End If

                ' Negative delays are clamped to zero, which Task.Delay accepts.
                Dim retryDelayMs = Math.Max(0, AppSettings.AudioRtpBindRetryDelayMs)
                Await Task.Delay(retryDelayMs).ConfigureAwait(False)
            Next

            ' Gives the function an ending path after the loop; each iteration otherwise returns a
            ' session or, on the last attempt, rethrows.
            Throw New InvalidOperationException("RTP media session creation did not complete.")
        End Function
    End Class
End Namespace
