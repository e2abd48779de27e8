' Streams AMI events from the supervisor socket to event handlers. ConnectAsync derives a ws or
' wss address, opens a ClientWebSocket with the session cookie and starts ReceiveLoopAsync as a
' background task. The loop joins each message's frames, decodes them as UTF-8 and passes the text
' to ProcessMessage, which raises AmiEventReceived for ami_event messages carrying a data object.
' The flag _isConnected, the socket and the cancellation source are shared; DisconnectAsync and
' Dispose cancel the source to stop the loop. Loop-side events are raised from the receive task,
' not the caller's thread.
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json

''' <summary>
''' WebSocket client for supervisor monitoring operations.
''' Streams AMI events in real time.
''' </summary>
Public Class SupervisorWebSocketClient
    Implements IDisposable

    Private _webSocket As ClientWebSocket
    Private _cancellationTokenSource As Threading.CancellationTokenSource
    Private _receiveTask As Task
    Private _isConnected As Boolean = False
    Private _disposed As Boolean = False
    Private _serverUrl As String = ""
    Private _sessionToken As String = ""

    ''' <summary>
    ''' Event raised when connection established
    ''' </summary>
    Public Event Connected As EventHandler

    ''' <summary>
    ''' Event raised when connection lost
    ''' </summary>
    Public Event Disconnected As EventHandler(Of String)

    ''' <summary>
    ''' Event raised when AMI event received
    ''' </summary>
    Public Event AmiEventReceived As EventHandler(Of AmiEventArgs)

    ''' <summary>
    ''' Event raised when error occurs
    ''' </summary>
    Public Event ErrorOccurred As EventHandler(Of String)

    ''' <summary>
    ''' Gets whether WebSocket is connected
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected AndAlso _webSocket IsNot Nothing AndAlso _webSocket.State = WebSocketState.Open
        End Get
    End Property

    Private Function BuildWebSocketUrl(serverUrl As String) As String
        Try
            Dim uri As New Uri(serverUrl)
            Dim scheme = If(uri.Scheme = "https", "wss", "ws")
            ' 7001 when the URL names no port (Uri then reports the scheme's default port).
            Dim port = If(uri.IsDefaultPort, 7001, uri.Port)
            Return $"{scheme}://{uri.Host}:{port}/ws/supervisor/"
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Silently drops any message that is not of type ami_event or lacks a payload or data; a JSON
    ''' error or a non-object data also ends quietly in the empty Catch.
    ''' </summary>
    Private Sub ProcessMessage(json As String)
        Try
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim msgType As String = Nothing
                TryGetProperty(Of String)(root, "type", msgType)

                If Not String.Equals(msgType, "ami_event", StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                Dim payloadEl As JsonElement
                If Not root.TryGetProperty("payload", payloadEl) Then Return

                Dim eventName As String = Nothing
                TryGetProperty(Of String)(payloadEl, "event_name", eventName)

                Dim dataEl As JsonElement
                If payloadEl.TryGetProperty("data", dataEl) Then
                    ' Keys compare case-insensitively; two keys differing only by case collapse
                    ' into one, and the later value wins.
                    Dim data As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each prop In dataEl.EnumerateObject()
                        ' JsonElement.ToString gives a string's text without quotes and the raw
                        ' JSON of anything else, so 5 becomes "5" and a nested object becomes its
                        ' JSON text.
                        data(prop.Name) = prop.Value.ToString()
                    Next

                    ' Handlers run on the receive task before the next message is read, so a slow
                    ' handler holds up receiving.
                    RaiseEvent AmiEventReceived(Me, New AmiEventArgs(eventName, data))
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cancels before disposing, so the receive loop ends as cancelled and raises no Disconnected;
    ''' the receive task is not awaited. Later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _isConnected = False
                _cancellationTokenSource?.Cancel()
                _cancellationTokenSource?.Dispose()
                _webSocket?.Dispose()
            End If

            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Returns True only after the handshake succeeds; every failure raises ErrorOccurred and
    ''' returns False.
    ''' </summary>
    Public Async Function ConnectAsync(serverUrl As String, sessionToken As String) As Task(Of Boolean)
        Try
            _serverUrl = serverUrl
            _sessionToken = sessionToken

            Dim wsUrl = BuildWebSocketUrl(serverUrl)
            If String.IsNullOrWhiteSpace(wsUrl) Then
                RaiseEvent ErrorOccurred(Me, "Invalid supervisor WebSocket URL")
                Return False
            End If

            ' Cancelling the old token ends any earlier receive loop before the new one starts;
            ' it comes before the old socket is disposed, so that loop ends as cancelled.
            _cancellationTokenSource?.Cancel()

            _webSocket?.Dispose()

            _webSocket = New ClientWebSocket()
            ' The session reaches the server as the sessionid cookie on the upgrade request.
            _webSocket.Options.SetRequestHeader("Cookie", $"sessionid={sessionToken}")
            _webSocket.Options.KeepAliveInterval = TimeSpan.FromSeconds(AppSettings.WsKeepAliveSeconds)

            _cancellationTokenSource = New Threading.CancellationTokenSource()

            Await _webSocket.ConnectAsync(New Uri(wsUrl), _cancellationTokenSource.Token)

            ' Set before the loop starts because its While condition checks this flag; set later,
            ' the loop could exit at once.
            _isConnected = True
            _receiveTask = Task.Run(AddressOf ReceiveLoopAsync, _cancellationTokenSource.Token)

            RaiseEvent Connected(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, $"Supervisor WS error: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels to stop the loop, then closes with CancellationToken.None so the cancelled token
    ''' cannot abort the close. Disconnected comes from here, since the loop's cancelled path raises
    ''' none.
    ''' </summary>
    Public Async Function DisconnectAsync() As Task
        Try
            _isConnected = False
            _cancellationTokenSource?.Cancel()

            If _webSocket IsNot Nothing AndAlso _webSocket.State = WebSocketState.Open Then
                Await _webSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "Disconnecting", Threading.CancellationToken.None)
            End If

            RaiseEvent Disconnected(Me, "User disconnected")
        Catch
        End Try
    End Function

    Private Async Function ReceiveLoopAsync() As Task
        ' For example, a 10000-byte message can arrive as reads of 4096, 4096 and 1808 bytes,
        ' which are gathered into received.
        Dim buffer(4095) As Byte
        ' Stays empty on cancellation, and an empty reason means no Disconnected event.
        Dim closeReason As String = ""
        ' The loop keeps the socket and token it started with, not those of a later ConnectAsync.
        Dim webSocket = _webSocket
        Dim token = _cancellationTokenSource.Token
        Try
            While _isConnected AndAlso webSocket.State = WebSocketState.Open AndAlso Not token.IsCancellationRequested
                ' Bytes are gathered whole before decoding, so a character split across two reads
                ' is not broken.
                Dim received As New IO.MemoryStream()
                Dim endOfMessage As Boolean

                Do
                    Dim result = Await webSocket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), token)
                    ' A Close frame ends the outer loop and drops any bytes already gathered for
                    ' that message.
                    If result.MessageType = WebSocketMessageType.Close Then
                        _isConnected = False
                        closeReason = "Server closed connection"
                        Exit While
                    End If

                    received.Write(buffer, 0, result.Count)
                    endOfMessage = result.EndOfMessage
                Loop While Not endOfMessage

                Dim json = Encoding.UTF8.GetString(received.ToArray())
                If Not String.IsNullOrWhiteSpace(json) Then
                    ProcessMessage(json)
                End If
            End While
        Catch ex As OperationCanceledException
        Catch ex As WebSocketException
            ' Socket and other failures clear the flag and set a reason, so Disconnected reports
            ' them.
            _isConnected = False
            closeReason = $"Supervisor WS error: {ex.Message}"
        Catch ex As Exception
            _isConnected = False
            closeReason = $"Supervisor WS receive error: {ex.Message}"
        End Try

        If Not String.IsNullOrWhiteSpace(closeReason) Then
            RaiseEvent Disconnected(Me, closeReason)
        End If
    End Function
End Class
