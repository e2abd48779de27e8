' Keeps one client WebSocket open to a chat server, sends JSON chat messages, typing signals and
' read receipts over it, and turns incoming JSON messages into typed events. ConnectAsync derives
' a ws or wss URL from an HTTP server URL and opens the socket through OpenWebSocketAsync, trying
' a fallback URL once if the primary host fails DNS. It then starts ReceiveLoopAsync on a
' background task. That loop reassembles frames and hands each message to ProcessMessage; after an
' unexpected close or error it raises Disconnected and calls TryReconnectAsync, which reuses the
' stored server URL and session token. The socket, its token source and the connected flag are
' shared by all these paths, and Dispose cancels them and stops later reconnects.
Imports System.Net.Security
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Public Class ChatWebSocketClient
    Implements IDisposable

    Private _webSocket As ClientWebSocket
    Private _cancellationTokenSource As CancellationTokenSource
    Private _receiveTask As Task
    ''' <summary>
    ''' Set only after a connect succeeds and cleared on disconnect, close, receive error or
    ''' dispose; the receive loop also checks it on each pass, so clearing it ends the loop after
    ''' the current message.
    ''' </summary>
    Private _isConnected As Boolean = False
    Private _disposed As Boolean = False
    ''' <summary>
    ''' The server URL and session token are kept so that TryReconnectAsync can call ConnectAsync
    ''' again without the caller.
    ''' </summary>
    Private _serverUrl As String = ""
    Private _sessionToken As String = ""
    ''' <summary>
    ''' Counts reconnect tries since the last successful connect; ConnectAsync resets it to zero,
    ''' and TryReconnectAsync stops once it reaches AppSettings.WsMaxReconnectAttempts.
    ''' </summary>
    Private _reconnectAttempts As Integer = 0

    ' Events
    Public Event Connected As EventHandler
    ''' <summary>
    ''' Carries a reason text, either "User disconnected" or the close or error reason found by the
    ''' receive loop.
    ''' </summary>
    Public Event Disconnected As EventHandler(Of String)
    Public Event MessageReceived As EventHandler(Of Chat.ChatMessage)
    ''' <summary>
    ''' TypingReceived, ReadReceived, UserOnline and UserOffline pass the user id read from the
    ''' incoming message.
    ''' </summary>
    Public Event TypingReceived As EventHandler(Of Integer)
    Public Event ReadReceived As EventHandler(Of Integer)
    Public Event UserOnline As EventHandler(Of Integer)
    Public Event UserOffline As EventHandler(Of Integer)
    Public Event OperatorStatusReceived As EventHandler(Of OperatorStatusEventArgs)
    Public Event AnnouncementReceived As EventHandler
    Public Event ErrorOccurred As EventHandler(Of String)

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' The flag alone is not enough: the server can close the socket before the receive
            ' loop has cleared the flag, so the socket state is checked too.
            Return _isConnected AndAlso _webSocket IsNot Nothing AndAlso _webSocket.State = WebSocketState.Open
        End Get
    End Property

    ''' <summary>
    ''' True only when the URL's host is the primary API host and the exception is a DNS failure; a
    ''' URL that cannot be parsed gives False rather than an exception.
    ''' </summary>
    Private Function ShouldRetryWithFallback(wsUrl As String, ex As Exception) As Boolean
        Try
            Dim uri As New Uri(wsUrl)
            Return AppNetworkFallback.IsPrimaryApiHost(uri.Host) AndAlso AppNetworkFallback.IsDnsFailure(ex)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Build WebSocket URL from HTTP server URL
    ''' </summary>
    Private Function BuildWebSocketUrl(serverUrl As String) As String
        Try
            Dim uri As New Uri(serverUrl)
            ' Convert http:// to ws:// or https:// to wss://
            Dim wsScheme = If(uri.Scheme = "https", "wss", "ws")
            ' Use the server's port, or 7001 when the URL has none (Uri then reports the scheme's
            ' default port)
            Dim wsPort = If(uri.IsDefaultPort, 7001, uri.Port)
            Return $"{wsScheme}://{uri.Host}:{wsPort}/ws/chat/"
        Catch
            ' Returning Nothing lets ConnectAsync report "Invalid server URL" instead of throwing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connect to the chat WebSocket server
    ''' </summary>
    Public Async Function ConnectAsync(serverUrl As String, sessionToken As String) As Task(Of Boolean)
        Try
            _serverUrl = serverUrl
            _sessionToken = sessionToken

            Dim wsUrl = BuildWebSocketUrl(serverUrl)
            If String.IsNullOrEmpty(wsUrl) Then
                RaiseEvent ErrorOccurred(Me, "Invalid server URL")
                Return False
            End If

            Dim fallbackWsUrl As String = Nothing
            Dim originalException As Exception = Nothing
            ' A failure is sent to the fallback URL only when ShouldRetryWithFallback accepts it;
            ' any other failure is rethrown to the outer handlers.
            Try
                Await OpenWebSocketAsync(wsUrl, sessionToken)
            Catch ex As Exception
                If ShouldRetryWithFallback(wsUrl, ex) Then
                    fallbackWsUrl = AppNetworkFallback.BuildFallbackUrl(wsUrl)
                    originalException = ex
                Else
                    Throw
                End If
            End Try

            If Not String.IsNullOrWhiteSpace(fallbackWsUrl) Then
                Try
                    Await OpenWebSocketAsync(fallbackWsUrl, sessionToken)
                Catch
                    ' If the fallback also fails, the first exception is rethrown, so the reported
                    ' message describes the primary host's failure rather than the fallback's.
                    Throw originalException
                End Try
            End If

            _isConnected = True
            _reconnectAttempts = 0

            ' Start receive loop
            _receiveTask = Task.Run(AddressOf ReceiveLoopAsync, _cancellationTokenSource.Token)

            RaiseEvent Connected(Me, EventArgs.Empty)
            Return True
        Catch ex As WebSocketException
            RaiseEvent ErrorOccurred(Me, $"WebSocket error: {ex.Message}")
            Return False
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, $"Connection error: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disconnect from the server
    ''' </summary>
    Public Async Function DisconnectAsync() As Task
        Try
            ' Clearing the flag and cancelling first makes a pending ReceiveAsync end through
            ' OperationCanceledException, which the loop treats as a normal stop and does not
            ' follow with a reconnect.
            _isConnected = False
            _cancellationTokenSource?.Cancel()

            If _webSocket IsNot Nothing AndAlso _webSocket.State = WebSocketState.Open Then
                ' CancellationToken.None is used because the stored token has just been cancelled
                ' and would stop the close handshake.
                Await _webSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "Disconnecting", CancellationToken.None)
            End If
            RaiseEvent Disconnected(Me, "User disconnected")
        Catch ex As Exception
            ' Ignore close errors
        End Try
    End Function

    ''' <summary>
    ''' Send a chat message
    ''' </summary>
    Public Async Function SendMessageAsync(recipientId As Integer, text As String) As Task(Of Boolean)
        ' Unlike the typing and read-receipt senders, a message send when not connected is
        ' reported through ErrorOccurred.
        If Not IsConnected Then
            RaiseEvent ErrorOccurred(Me, "Not connected to server")
            Return False
        End If

        Try
            ' The payload has no "type" field, e.g. {"recipient_id":5,"text":"hi"}; the whole
            ' message goes out as one final text frame.
            Dim payload = JsonSerializer.Serialize(New With {
                .recipient_id = recipientId,
                .text = text
            })
            Dim bytes = Encoding.UTF8.GetBytes(payload)
            Dim segment = New ArraySegment(Of Byte)(bytes)

            Await _webSocket.SendAsync(segment, WebSocketMessageType.Text, True, _cancellationTokenSource.Token)
            Return True
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, $"Send error: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Send typing indicator
    ''' </summary>
    Public Async Function SendTypingAsync(recipientId As Integer) As Task
        ' Typing signals are best-effort: when offline they are dropped without an event.
        If Not IsConnected Then Return

        Try
            Dim payload = JsonSerializer.Serialize(New With {
                .type = "typing",
                .recipient_id = recipientId
            })
            Dim bytes = Encoding.UTF8.GetBytes(payload)
            Dim segment = New ArraySegment(Of Byte)(bytes)
            Await _webSocket.SendAsync(segment, WebSocketMessageType.Text, True, _cancellationTokenSource.Token)
        Catch
            ' Ignore typing indicator errors
        End Try
    End Function

    ''' <summary>
    ''' Send read receipt
    ''' </summary>
    Public Async Function SendReadReceiptAsync(senderId As Integer) As Task
        If Not IsConnected Then Return

        Try
            ' A read receipt names the sender whose messages were read, e.g.
            ' {"type":"read","sender_id":12}.
            Dim payload = JsonSerializer.Serialize(New With {
                .type = "read",
                .sender_id = senderId
            })
            Dim bytes = Encoding.UTF8.GetBytes(payload)
            Dim segment = New ArraySegment(Of Byte)(bytes)
            Await _webSocket.SendAsync(segment, WebSocketMessageType.Text, True, _cancellationTokenSource.Token)
        Catch
            ' Ignore read receipt errors
        End Try
    End Function

    Private Async Function OpenWebSocketAsync(wsUrl As String, sessionToken As String) As Task
        ' Cancelling the previous token source before its socket is disposed ends any receive loop
        ' still bound to it. That loop then takes the cancellation path and does not start a
        ' second reconnect.
        _cancellationTokenSource?.Cancel()
        _webSocket?.Dispose()
        _webSocket = New ClientWebSocket()
        ' The session token is sent as a sessionid cookie on the handshake request.
        _webSocket.Options.SetRequestHeader("Cookie", $"sessionid={sessionToken}")
        _webSocket.Options.KeepAliveInterval = TimeSpan.FromSeconds(AppSettings.WsKeepAliveSeconds)

        ' A fresh token source goes with each new socket, so cancelling one connection does not
        ' affect the next.
        _cancellationTokenSource = New CancellationTokenSource()

        Await _webSocket.ConnectAsync(New Uri(wsUrl), _cancellationTokenSource.Token)
    End Function

    ''' <summary>
    ''' Background receive loop
    ''' </summary>
    Private Async Function ReceiveLoopAsync() As Task
        ' Each read takes at most 4096 bytes; a 10,000-byte message arrives as reads of 4096, 4096
        ' and 1808 bytes before EndOfMessage is true.
        Dim buffer(4095) As Byte
        Dim shouldReconnect = False
        Dim reconnectReason = ""
        ' The loop keeps the socket and token it started with, so a later ConnectAsync that
        ' replaces the fields never has this loop reading the new socket.
        Dim webSocket = _webSocket
        Dim token = _cancellationTokenSource.Token

        Try
            While _isConnected AndAlso webSocket.State = WebSocketState.Open AndAlso Not token.IsCancellationRequested
                ' Bytes are gathered whole before decoding, so a character split across two reads
                ' is not broken.
                Dim received As New IO.MemoryStream()
                Dim result As WebSocketReceiveResult

                Do
                    result = Await webSocket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), token)
                    ' A Close frame leaves both the inner Do and the While at once, and is treated
                    ' as unexpected, so a reconnect follows.
                    If result.MessageType = WebSocketMessageType.Close Then
                        _isConnected = False
                        reconnectReason = "Server closed connection"
                        shouldReconnect = True
                        Exit While
                    End If
                    received.Write(buffer, 0, result.Count)
                Loop While Not result.EndOfMessage

                Dim message = Encoding.UTF8.GetString(received.ToArray())
                ' Blank or whitespace-only messages are skipped and never reach ProcessMessage.
                If Not String.IsNullOrWhiteSpace(message) Then
                    ProcessMessage(message)
                End If
            End While
        Catch ex As OperationCanceledException
        Catch ex As WebSocketException
            ' Socket and other receive errors mark the client disconnected and ask for a
            ' reconnect; cancellation, caught just above, does neither.
            _isConnected = False
            reconnectReason = $"WebSocket error: {ex.Message}"
            shouldReconnect = True
        Catch ex As Exception
            _isConnected = False
            reconnectReason = $"Receive error: {ex.Message}"
            shouldReconnect = True
        End Try

        ' Trigger reconnect after an unexpected disconnect
        If shouldReconnect Then
            RaiseEvent Disconnected(Me, reconnectReason)
            ' The reconnect runs on this loop's task, after Disconnected has been raised.
            Await TryReconnectAsync()
        End If
    End Function

    ''' <summary>
    ''' Attempt to reconnect after a fixed delay
    ''' </summary>
    Private Async Function TryReconnectAsync() As Task
        ' Both _disposed checks are needed, since Dispose can happen during the delay; the second
        ' also stops when no URL or token was ever stored.
        If _disposed OrElse _reconnectAttempts >= AppSettings.WsMaxReconnectAttempts Then
            Return
        End If

        _reconnectAttempts += 1

        ' Wait before reconnecting
        Await Task.Delay(AppSettings.WsReconnectDelayMs)

        If _disposed OrElse String.IsNullOrEmpty(_serverUrl) OrElse String.IsNullOrEmpty(_sessionToken) Then
            Return
        End If

        ' A successful ConnectAsync resets the counter and starts a new receive loop, which can
        ' trigger its own reconnect later. With a maximum of 3, failures give tries 1, 2 and 3,
        ' then the recursion stops.
        Dim success = Await ConnectAsync(_serverUrl, _sessionToken)
        If Not success AndAlso _reconnectAttempts < AppSettings.WsMaxReconnectAttempts Then
            Await TryReconnectAsync()
        End If
    End Function

    ''' <summary>
    ''' Process incoming JSON message
    ''' </summary>
    Private Sub ProcessMessage(json As String)
        Try
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim msgType As String = "message"
                root.TryGetProperty("type", msgType)

                ' The type is compared in lower case, so "Typing" and "typing" match; types not
                ' listed below are ignored.
                Select Case msgType.ToLowerInvariant()
                    Case "message"
                        Dim chatMessage = ParseChatMessage(root)
                        If chatMessage IsNot Nothing Then
                            RaiseEvent MessageReceived(Me, chatMessage)
                        End If

                    Case "typing"
                        Dim userId As Integer = 0
                        ' sender_id is tried before user_id, so when both are present sender_id
                        ' wins.
                        If root.TryGetProperty("sender_id", userId) OrElse root.TryGetProperty("user_id", userId) Then
                            RaiseEvent TypingReceived(Me, userId)
                        End If

                    Case "online"
                        Dim userId As Integer = 0
                        If root.TryGetProperty("user_id", userId) Then
                            RaiseEvent UserOnline(Me, userId)
                        End If

                    Case "offline"
                        Dim userId As Integer = 0
                        If root.TryGetProperty("user_id", userId) Then
                            RaiseEvent UserOffline(Me, userId)
                        End If

                    Case "user_status"
                        Dim dataElement = root
                        root.TryGetProperty("data", dataElement)
                        Dim userId As Integer = 0
                        Dim status As String = Nothing
                        If dataElement.TryGetProperty("user_id", userId) AndAlso dataElement.TryGetProperty("status", status) Then
                            If String.Equals(status, "online", StringComparison.OrdinalIgnoreCase) Then
                                RaiseEvent UserOnline(Me, userId)
                            ElseIf String.Equals(status, "offline", StringComparison.OrdinalIgnoreCase) Then
                                RaiseEvent UserOffline(Me, userId)
                            End If
                        End If

                    Case "operator_status"
                        Dim dataElement = root
                        root.TryGetProperty("data", dataElement)
                        Dim userId As Integer = 0
                        Dim status As String = Nothing
                        Dim statusText As String = Nothing
                        dataElement.TryGetProperty("user_id", userId)
                        dataElement.TryGetProperty("status", status)
                        dataElement.TryGetProperty("status_text", statusText)

                        ' The event is raised only for a positive user id and a non-blank status;
                        ' statusText may still be Nothing.
                        If userId > 0 AndAlso Not String.IsNullOrWhiteSpace(status) Then
                            RaiseEvent OperatorStatusReceived(Me, New OperatorStatusEventArgs(userId, status, statusText))
                        End If

                    Case "read"
                        Dim readerId As Integer = 0
                        Dim dataElement = root
                        root.TryGetProperty("data", dataElement)
                        ' reader_id is tried before user_id.
                        If dataElement.TryGetProperty("reader_id", readerId) OrElse dataElement.TryGetProperty("user_id", readerId) Then
                            RaiseEvent ReadReceived(Me, readerId)
                        End If

                    Case "announcement"
                        RaiseEvent AnnouncementReceived(Me, EventArgs.Empty)

                    Case "error"
                        Dim errorMsg As String = "Unknown error"
                        root.TryGetProperty("message", errorMsg)
                        RaiseEvent ErrorOccurred(Me, errorMsg)
                End Select
            End Using
        Catch ex As Exception
            ' Ignore parse errors
        End Try
    End Sub

    ''' <summary>
    ''' Parse chat message from JSON element
    ''' </summary>
    Private Function ParseChatMessage(root As JsonElement) As Chat.ChatMessage
        Try
            Dim data = root
            root.TryGetProperty("data", data)

            Dim msg As New Chat.ChatMessage()
            Dim id As Integer
            Dim senderId As Integer
            Dim recipientId As Integer
            Dim senderName As String
            Dim recipientName As String
            Dim text As String
            Dim timestamp As String
            Dim isRead As Boolean

            If data.TryGetProperty("id", id) Then
                msg.Id = id
            End If
            If data.TryGetProperty("sender_id", senderId) Then
                msg.SenderId = senderId
            End If
            ' Later keys overwrite earlier ones: "sender" wins over "sender_id" and "recipient"
            ' over "recipient_id".
            If data.TryGetProperty("sender", senderId) Then
                msg.SenderId = senderId
            End If
            senderName = Nothing
            If data.TryGetProperty("sender_name", senderName) Then
                msg.SenderName = senderName
            End If
            If data.TryGetProperty("recipient_id", recipientId) Then
                msg.RecipientId = recipientId
            End If
            If data.TryGetProperty("recipient", recipientId) Then
                msg.RecipientId = recipientId
            End If
            recipientName = Nothing
            If data.TryGetProperty("recipient_name", recipientName) Then
                msg.RecipientName = recipientName
            End If
            text = Nothing
            If data.TryGetProperty("text", text) Then
                msg.Text = text
            End If
            ' For text, the last key found wins, so the order of preference is content, then
            ' message, then text; {"text":"a","content":"b"} gives Text "b".
            If data.TryGetProperty("message", text) Then
                msg.Text = text
            End If
            If data.TryGetProperty("content", text) Then
                msg.Text = text
            End If
            timestamp = Nothing
            If data.TryGetProperty("timestamp", timestamp) OrElse data.TryGetProperty("created_at", timestamp) Then
                ' Passing the property ByRef copies the parsed value back; if parsing fails,
                ' Timestamp becomes DateTime.MinValue.
                DateTime.TryParse(timestamp, msg.Timestamp)
            Else
                ' With neither timestamp key present, the local receive time is used.
                msg.Timestamp = DateTime.Now
            End If
            If data.TryGetProperty("is_read", isRead) Then
                msg.IsRead = isRead
            End If

            Return msg
        Catch
            ' Nothing tells ProcessMessage to raise no MessageReceived for this message.
            Return Nothing
        End Try
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                ' The token is cancelled before its source and the socket are disposed, so a
                ' running receive loop ends through cancellation and does not reconnect. Disposal
                ' raises no Disconnected event.
                _isConnected = False
                _cancellationTokenSource?.Cancel()
                _cancellationTokenSource?.Dispose()
                _webSocket?.Dispose()
            End If
            ' Setting the flag makes repeated Dispose calls do nothing and stops TryReconnectAsync
            ' at either of its checks.
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
