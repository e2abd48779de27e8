' Stand-in for SIPSorcery.LogFactory (SIPSorcery NuGet package): keeps the logger factory the
' program hands over; the SIP transport writes its message traces to a logger made from it.
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Extensions.Logging

Namespace SIPSorcery

    Public Class LogFactory
        Private Shared _factory As ILoggerFactory
        Private Shared _logger As ILogger

        Public Shared Sub [Set](factory As ILoggerFactory)
            _factory = factory
            _logger = If(factory Is Nothing, Nothing, factory.CreateLogger("SIPSorcery"))
        End Sub

        Friend Shared Sub Trace(text As String)
            Dim logger = _logger
            If logger IsNot Nothing Then
                Try
                    logger.LogDebug(text)
                Catch
                End Try
            End If
        End Sub
    End Class

End Namespace

Namespace SIPSorcery.Sys

    ' The receive loop of the SIP and RTP sockets: hands each datagram to handle until closed()
    ' says the socket was closed. A datagram whose handler throws is dropped and traced.
    Friend Module UdpReceiver
        Friend Sub Run(socket As Socket, bufferSize As Integer, closed As Func(Of Boolean), what As String, handle As Action(Of Byte(), Integer, IPEndPoint))
            Dim buffer(bufferSize - 1) As Byte
            While Not closed()
                Dim from As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim count As Integer
                Try
                    count = socket.ReceiveFrom(buffer, from)
                Catch ex As SocketException
                    If closed() Then Exit While
                    Continue While
                Catch
                    Exit While
                End Try
                Try
                    handle(buffer, count, DirectCast(from, IPEndPoint))
                Catch ex As Exception
                    LogFactory.Trace(what & " dropped: " & ex.Message)
                End Try
            End While
        End Sub
    End Module

    ' Stand-in for SIPSorcery.Sys.PortRange: hands out ports of an inclusive range for RTP sockets.
    Public Class PortRange
        Private ReadOnly _start As Integer
        Private ReadOnly _end As Integer
        Private ReadOnly _shuffle As Boolean
        Private _next As Integer
        Private Shared ReadOnly _random As New Random()

        Public Sub New(startPort As Integer, endPort As Integer, shuffle As Boolean)
            If startPort < 1 OrElse endPort > 65535 OrElse endPort < startPort Then
                Throw New ArgumentException("Invalid port range.")
            End If
            _start = startPort
            _end = endPort
            _shuffle = shuffle
            _next = startPort
        End Sub

        ' Next candidate port; RTP ports are even.
        Friend Function GetNextPort() As Integer
            SyncLock Me
                Dim port As Integer
                If _shuffle Then
                    SyncLock _random
                        port = _random.Next(_start, _end + 1)
                    End SyncLock
                Else
                    port = _next
                    _next += 2
                    If _next > _end Then _next = _start
                End If
                If port Mod 2 = 1 Then port -= 1
                If port < _start Then port += 2
                Return port
            End SyncLock
        End Function
    End Class

End Namespace
