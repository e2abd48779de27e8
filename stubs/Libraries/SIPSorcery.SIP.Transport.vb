' Stand-in for SIPSorcery.SIP.SIPTransport and SIPChannel (SIPSorcery NuGet package): one UDP
' channel on 0.0.0.0 with an OS-chosen port, opened by the constructor. Requests are sent to their
' URI's host:port (5060 by default); responses to the request's source, else the top Via.
' Every inbound message is raised on the two transport events, after the stack's own user agents
' have seen it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports SIPSorcery.Sys

Namespace SIPSorcery.SIP

    Public Delegate Sub SIPTransportRequestDelegate(localSIPEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, sipRequest As SIPRequest)
    Public Delegate Sub SIPTransportResponseDelegate(localSIPEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, sipResponse As SIPResponse)

    Public Class SIPChannel
        Friend Sub New(listening As SIPEndPoint)
            ListeningSIPEndPoint = listening
        End Sub

        Public ReadOnly Property ListeningSIPEndPoint As SIPEndPoint
    End Class

    Public Class SIPTransport
        Private ReadOnly _socket As Socket
        Private ReadOnly _channel As SIPChannel
        Private ReadOnly _port As Integer
        Private _closed As Boolean
        Private ReadOnly _lock As New Object()
        Private _requestHandlers As SIPTransportRequestDelegate
        Private _responseHandlers As SIPTransportResponseDelegate
        ' The stack's own consumers (user agents, registration agents), called before the events.
        Private ReadOnly _requestListeners As New List(Of Func(Of SIPRequest, Boolean))
        Private ReadOnly _responseListeners As New List(Of Action(Of SIPResponse))
        Private ReadOnly _newCallListeners As New List(Of Func(Of SIPRequest, Boolean))
        Private ReadOnly _seenInvites As New HashSet(Of String)

        Public Sub New()
            _socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _socket.Bind(New IPEndPoint(IPAddress.Any, 0))
            _port = DirectCast(_socket.LocalEndPoint, IPEndPoint).Port
            _channel = New SIPChannel(New SIPEndPoint(New IPEndPoint(IPAddress.Any, _port)))
            Dim t As New Thread(Sub() UdpReceiver.Run(_socket, 65536, Function() _closed, "SIP message", AddressOf OnDatagram)) With {.IsBackground = True, .Name = "SIP UDP " & _port}
            t.Start()
        End Sub

        Public Function GetSIPChannels() As List(Of SIPChannel)
            Return New List(Of SIPChannel) From {_channel}
        End Function

        Public Custom Event SIPTransportRequestReceived As SIPTransportRequestDelegate
            AddHandler(value As SIPTransportRequestDelegate)
                SyncLock _lock
                    ' SIPSorcery declares this as an ordinary event, which calls every handler
                    ' added to it. Here, any earlier handler whose Target is the same object as
                    ' the new one's is dropped first. The response event does the same.
                    _requestHandlers = CType([Delegate].Combine(WithoutTarget(_requestHandlers, value.Target), value), SIPTransportRequestDelegate)
                End SyncLock
            End AddHandler
            RemoveHandler(value As SIPTransportRequestDelegate)
                SyncLock _lock
                    _requestHandlers = CType([Delegate].Remove(_requestHandlers, value), SIPTransportRequestDelegate)
                End SyncLock
            End RemoveHandler
            RaiseEvent(localSIPEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, sipRequest As SIPRequest)
                Dim handlers = _requestHandlers
                If handlers IsNot Nothing Then handlers(localSIPEndPoint, remoteEndPoint, sipRequest)
            End RaiseEvent
        End Event

        Public Custom Event SIPTransportResponseReceived As SIPTransportResponseDelegate
            AddHandler(value As SIPTransportResponseDelegate)
                SyncLock _lock
                    _responseHandlers = CType([Delegate].Combine(WithoutTarget(_responseHandlers, value.Target), value), SIPTransportResponseDelegate)
                End SyncLock
            End AddHandler
            RemoveHandler(value As SIPTransportResponseDelegate)
                SyncLock _lock
                    _responseHandlers = CType([Delegate].Remove(_responseHandlers, value), SIPTransportResponseDelegate)
                End SyncLock
            End RemoveHandler
            RaiseEvent(localSIPEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, sipResponse As SIPResponse)
                Dim handlers = _responseHandlers
                If handlers IsNot Nothing Then handlers(localSIPEndPoint, remoteEndPoint, sipResponse)
            End RaiseEvent
        End Event

        ' RemoveHandler with AddressOf cannot find a relaxed-conversion stub, so a second AddHandler
        ' from the same object replaces the first instead of piling up.
        Private Shared Function WithoutTarget(list As [Delegate], target As Object) As [Delegate]
            If list Is Nothing OrElse target Is Nothing Then Return list
            Dim result As [Delegate] = Nothing
            For Each d In list.GetInvocationList()
                If d.Target Is target Then Continue For
                result = [Delegate].Combine(result, d)
            Next
            Return result
        End Function

        ''' <summary>
        ''' The waitForDns argument is ignored here and in SendResponseAsync: SendRequest resolves
        ''' any host name inside the task before sending, whereas SIPSorcery uses this flag to
        ''' decide whether to wait for a DNS lookup.
        ''' </summary>
        Public Function SendRequestAsync(sipRequest As SIPRequest, waitForDns As Boolean) As Task(Of SocketError)
            Return Task.Run(Function() SendRequest(sipRequest, Nothing))
        End Function

        Public Function SendResponseAsync(sipResponse As SIPResponse, waitForDns As Boolean) As Task(Of SocketError)
            Return Task.Run(Function() SendResponse(sipResponse))
        End Function

        Public Sub Shutdown()
            SyncLock _lock
                If _closed Then Return
                _closed = True
            End SyncLock
            Try
                _socket.Close()
            Catch
            End Try
        End Sub

        ' ---- used by the stack's user agents ----

        Friend ReadOnly Property Port As Integer
            Get
                Return _port
            End Get
        End Property

        Friend Sub AddRequestListener(listener As Func(Of SIPRequest, Boolean))
            SyncLock _lock
                _requestListeners.Add(listener)
            End SyncLock
        End Sub

        Friend Sub AddResponseListener(listener As Action(Of SIPResponse))
            SyncLock _lock
                _responseListeners.Add(listener)
            End SyncLock
        End Sub

        Friend Sub AddNewCallListener(listener As Func(Of SIPRequest, Boolean))
            SyncLock _lock
                _newCallListeners.Add(listener)
            End SyncLock
        End Sub

        Friend Shared Function Resolve(uri As SIPURI) As IPEndPoint
            Dim host = uri.HostName
            Dim address As IPAddress = Nothing
            If Not IPAddress.TryParse(host, address) Then
                address = Array.Find(Dns.GetHostAddresses(host), Function(a) a.AddressFamily = AddressFamily.InterNetwork)
                If address Is Nothing Then Throw New SocketException(CInt(SocketError.HostNotFound))
            End If
            Return New IPEndPoint(address, uri.PortOrDefault)
        End Function

        ' The local address the OS would use to reach the destination (127.0.0.1 for loopback).
        Friend Shared Function LocalAddressFor(destination As IPAddress) As IPAddress
            Try
                Using probe As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    probe.Connect(New IPEndPoint(destination, 9))
                    Return DirectCast(probe.LocalEndPoint, IPEndPoint).Address
                End Using
            Catch
                Return IPAddress.Loopback
            End Try
        End Function

        ' Sends a request to "destination" (or its URI's host:port); adds a Via when it has none.
        Friend Function SendRequest(req As SIPRequest, destination As IPEndPoint) As SocketError
            Try
                If destination Is Nothing Then destination = Resolve(req.URI)
                If req.Header.Vias.Count = 0 Then
                    req.Header.Vias.Add($"SIP/2.0/UDP {LocalAddressFor(destination.Address)}:{_port};rport;branch={NewBranch()}")
                End If
                Return SendText(req.ToString(), destination)
            Catch ex As SocketException
                Return ex.SocketErrorCode
            Catch ex As ObjectDisposedException
                Return SocketError.Shutdown
            End Try
        End Function

        Friend Function SendResponse(resp As SIPResponse) As SocketError
            Try
                Dim destination As IPEndPoint = If(resp.SendTo?.GetIPEndPoint(), ViaDestination(resp.Header.TopVia))
                If destination Is Nothing Then Return SocketError.HostNotFound
                Return SendText(resp.ToString(), destination)
            Catch ex As SocketException
                Return ex.SocketErrorCode
            Catch ex As ObjectDisposedException
                Return SocketError.Shutdown
            End Try
        End Function

        ' received/rport of a Via, else its sent-by host:port.
        Private Shared Function ViaDestination(via As String) As IPEndPoint
            If via Is Nothing Then Return Nothing
            Dim semi = via.IndexOf(";"c)
            Dim params = If(semi < 0, "", via.Substring(semi))
            Dim sentBy = If(semi < 0, via, via.Substring(0, semi)).Trim()
            sentBy = sentBy.Substring(sentBy.LastIndexOf(" "c) + 1)
            Dim hostUri = SIPURI.ParseSIPURI("sip:" & sentBy)
            Dim ep = Resolve(hostUri)
            Dim received = GetParam(params, "received")
            Dim rport = GetParam(params, "rport")
            Dim address As IPAddress = Nothing
            If Not String.IsNullOrEmpty(received) AndAlso IPAddress.TryParse(received, address) Then ep.Address = address
            Dim port As Integer
            If Not String.IsNullOrEmpty(rport) AndAlso Integer.TryParse(rport, port) Then ep.Port = port
            Return ep
        End Function

        Private Function SendText(text As String, destination As IPEndPoint) As SocketError
            If _closed Then Return SocketError.Shutdown
            LogFactory.Trace($"SIP send to {destination}:{vbCrLf}{text}")
            _socket.SendTo(Encoding.UTF8.GetBytes(text), destination)
            Return SocketError.Success
        End Function

        Private Sub OnDatagram(buffer As Byte(), count As Integer, remoteEP As IPEndPoint)
            If count < 4 Then Return ' keep-alive CRLFs
            Dim text = Encoding.UTF8.GetString(buffer, 0, count)
            Dim msg = SIPMessageBase.Parse(text)
            If msg Is Nothing Then Return
            msg.RemoteSIPEndPoint = New SIPEndPoint(remoteEP)
            msg.LocalSIPEndPoint = New SIPEndPoint(New IPEndPoint(LocalAddressFor(remoteEP.Address), _port))
            LogFactory.Trace($"SIP received from {remoteEP}:{vbCrLf}{text}")
            Dispatch(msg)
        End Sub

        Private Sub Dispatch(msg As SIPMessageBase)
            Dim req = TryCast(msg, SIPRequest)
            If req IsNot Nothing Then
                Dim listeners As Func(Of SIPRequest, Boolean)()
                Dim newCall As Func(Of SIPRequest, Boolean)()
                SyncLock _lock
                    listeners = _requestListeners.ToArray()
                    newCall = _newCallListeners.ToArray()
                End SyncLock
                Dim consumed = False
                For Each l In listeners
                    Try
                        If l(req) Then consumed = True : Exit For
                    Catch ex As Exception
                        LogFactory.Trace("SIP request handler failed: " & ex.Message)
                    End Try
                Next
                If Not consumed AndAlso req.Method = SIPMethodsEnum.INVITE AndAlso String.IsNullOrEmpty(req.Header.To?.ToTag) Then
                    Dim key = req.Header.CallId & "|" & req.Header.CSeq & "|" & req.Header.TopViaBranch
                    Dim isNew As Boolean
                    SyncLock _lock
                        isNew = _seenInvites.Add(key)
                    End SyncLock
                    If isNew Then
                        For Each l In newCall
                            Try
                                If l(req) Then Exit For
                            Catch ex As Exception
                                LogFactory.Trace("SIP incoming call handler failed: " & ex.Message)
                            End Try
                        Next
                    End If
                End If
                RaiseEvent SIPTransportRequestReceived(req.LocalSIPEndPoint, req.RemoteSIPEndPoint, req)
            Else
                Dim resp = DirectCast(msg, SIPResponse)
                Dim listeners As Action(Of SIPResponse)()
                SyncLock _lock
                    listeners = _responseListeners.ToArray()
                End SyncLock
                For Each l In listeners
                    Try
                        l(resp)
                    Catch ex As Exception
                        LogFactory.Trace("SIP response handler failed: " & ex.Message)
                    End Try
                Next
                RaiseEvent SIPTransportResponseReceived(resp.LocalSIPEndPoint, resp.RemoteSIPEndPoint, resp)
            End If
        End Sub
    End Class

End Namespace
