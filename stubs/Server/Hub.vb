' Stand-in for the back-end's WebSocket side: /ws/chat/ (chat messages, typing, read receipts,
' presence, operator status, announcements) and /ws/supervisor/ (AMI events from the PBX).
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Public Class SocketConn
    Public Property Socket As WebSocket
    Public Property UserId As Integer
    Public Property Kind As String
    ' Frames to one socket are chained so they go out one at a time and in order.
    Public Property Tail As Task = Task.CompletedTask
End Class

Public Module Hub
    Private ReadOnly Chat As New List(Of SocketConn)
    Private ReadOnly Supervisor As New List(Of SocketConn)

    Public Function OnlineUserIds() As List(Of Integer)
        SyncLock Chat
            Return Chat.Select(Function(c) c.UserId).Distinct().ToList()
        End SyncLock
    End Function

    Public Function IsOnline(userId As Integer) As Boolean
        SyncLock Chat
            Return Chat.Any(Function(c) c.UserId = userId)
        End SyncLock
    End Function

    Public Async Function RunSocketAsync(ctx As HttpListenerContext, kind As String, op As OperatorInfo) As Task
        Dim wsCtx = Await ctx.AcceptWebSocketAsync(Nothing, TimeSpan.FromSeconds(30))
        Dim conn As New SocketConn With {.Socket = wsCtx.WebSocket, .UserId = op.Id, .Kind = kind}
        Dim list = If(kind = "chat", Chat, Supervisor)
        Dim first As Boolean
        SyncLock list
            first = Not list.Any(Function(c) c.UserId = op.Id)
            list.Add(conn)
        End SyncLock
        Say($"WS {kind} open: {op.Username} (id {op.Id})")
        If kind = "chat" AndAlso first Then
            SendToChat(Function(c) c.UserId <> op.Id, New Dictionary(Of String, Object) From {{"type", "online"}, {"user_id", op.Id}})
            SendOperatorStatus(op)
        End If

        Try
            Dim buffer(8191) As Byte
            While conn.Socket.State = WebSocketState.Open
                Using ms As New MemoryStream()
                    Dim res As WebSocketReceiveResult
                    Do
                        res = Await conn.Socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)
                        If res.MessageType = WebSocketMessageType.Close Then Exit While
                        ms.Write(buffer, 0, res.Count)
                    Loop Until res.EndOfMessage
                    Dim text = Encoding.UTF8.GetString(ms.ToArray())
                    Say($"WS {kind} < {op.Username}: {Cut(text)}")
                    If kind = "chat" Then HandleChatFrame(op, text)
                End Using
            End While
            If conn.Socket.State = WebSocketState.CloseReceived Then
                Await conn.Socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
            End If
        Catch ex As Exception
            Say($"WS {kind} {op.Username} dropped: {ex.Message}")
        End Try

        Dim last As Boolean
        SyncLock list
            list.Remove(conn)
            last = Not list.Any(Function(c) c.UserId = op.Id)
        End SyncLock
        conn.Socket.Dispose()
        Say($"WS {kind} closed: {op.Username}")
        If kind = "chat" AndAlso last Then
            SendToChat(Function(c) c.UserId <> op.Id, New Dictionary(Of String, Object) From {{"type", "offline"}, {"user_id", op.Id}})
            SendOperatorStatus(op)
        End If
    End Function

    Private Sub HandleChatFrame(op As OperatorInfo, text As String)
        Dim root As JsonElement
        Try
            root = JsonDocument.Parse(text).RootElement
        Catch ex As Exception
            SendToChat(Function(c) c.UserId = op.Id, New Dictionary(Of String, Object) From {{"type", "error"}, {"message", "Invalid JSON"}})
            Return
        End Try
        Dim type = Api.Str(root, "type")
        If String.IsNullOrEmpty(type) Then type = "message"

        Select Case type.ToLowerInvariant()
            Case "message"
                Dim recipientId = Api.Int(root, "recipient_id")
                Dim body = Api.Str(root, "text")
                Dim msg As ChatMessage = Nothing
                SyncLock Data.Sync
                    Dim recipient = Data.FindOperator(recipientId)
                    If String.IsNullOrWhiteSpace(body) OrElse (recipientId <> 0 AndAlso recipient Is Nothing) Then
                        msg = Nothing
                    Else
                        msg = New ChatMessage With {
                            .Id = Data.NextId(Data.Messages, Function(m) m.Id),
                            .SenderId = op.Id, .SenderName = op.FullName,
                            .RecipientId = recipientId,
                            .RecipientName = If(recipient Is Nothing, "Общий чат", recipient.FullName),
                            .Text = body, .Timestamp = Iso(DateTime.Now), .IsRead = False}
                        Data.Messages.Add(msg)
                    End If
                End SyncLock
                If msg Is Nothing Then
                    SendToChat(Function(c) c.UserId = op.Id, New Dictionary(Of String, Object) From {{"type", "error"}, {"message", "Unknown recipient or empty text"}})
                    Return
                End If
                Dim frame = New Dictionary(Of String, Object) From {{"type", "message"}, {"data", msg}}
                If recipientId = 0 Then
                    SendToChat(Function(c) True, frame)
                Else
                    SendToChat(Function(c) c.UserId = op.Id OrElse c.UserId = recipientId, frame)
                End If

            Case "typing"
                Dim recipientId = Api.Int(root, "recipient_id")
                Dim frame = New Dictionary(Of String, Object) From {{"type", "typing"}, {"sender_id", op.Id}, {"recipient_id", recipientId}}
                SendToChat(Function(c) c.UserId <> op.Id AndAlso (recipientId = 0 OrElse c.UserId = recipientId), frame)

            Case "read"
                Dim senderId = Api.Int(root, "sender_id")
                If senderId = 0 Then Return
                Dim marked As Integer
                SyncLock Data.Sync
                    For Each m In Data.Messages.Where(Function(x) x.SenderId = senderId AndAlso x.RecipientId = op.Id AndAlso Not x.IsRead)
                        m.IsRead = True
                        marked += 1
                    Next
                End SyncLock
                Say($"chat: {op.Username} read {marked} message(s) from id {senderId}")
                SendToChat(Function(c) c.UserId = senderId, New Dictionary(Of String, Object) From {
                    {"type", "read"}, {"data", New Dictionary(Of String, Object) From {{"reader_id", op.Id}}}})

            Case Else
                Say($"chat: ignored frame type '{type}'")
        End Select
    End Sub

    ''' <summary>An operator's status, as /api/contacts/ and the operator_status frame give it.</summary>
    Public Function StatusOf(o As OperatorInfo, online As Boolean) As String
        Return If(Not online, "offline", If(o.Paused, "paused", "online"))
    End Function

    ''' <summary>Sends every chat socket the operator's status as /api/contacts/ gives it now.</summary>
    Public Sub SendOperatorStatus(o As OperatorInfo)
        Dim status = StatusOf(o, IsOnline(o.Id))
        SendToChat(Function(c) True, New Dictionary(Of String, Object) From {
            {"type", "operator_status"},
            {"data", New Dictionary(Of String, Object) From {
                {"user_id", o.Id}, {"status", status}, {"status_text", If(status = "paused", "На паузе", "")}}}})
    End Sub

    Public Sub SendToChat(filter As Func(Of SocketConn, Boolean), frame As Object)
        Dim targets As List(Of SocketConn)
        SyncLock Chat
            targets = Chat.Where(filter).ToList()
        End SyncLock
        SendAll(targets, frame)
    End Sub

    Public Sub BroadcastSupervisor(frame As Object)
        Dim targets As List(Of SocketConn)
        SyncLock Supervisor
            targets = Supervisor.ToList()
        End SyncLock
        SendAll(targets, frame)
    End Sub

    Private Sub SendAll(targets As List(Of SocketConn), frame As Object)
        Dim text = ToJson(frame)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        For Each c In targets
            Dim conn = c
            SyncLock conn
                conn.Tail = conn.Tail.ContinueWith(Function(t) SendOneAsync(conn, bytes, text)).Unwrap()
            End SyncLock
        Next
    End Sub

    Private Async Function SendOneAsync(c As SocketConn, bytes As Byte(), text As String) As Task
        Try
            Await c.Socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None)
            Say($"WS {c.Kind} > id {c.UserId}: {Cut(text)}")
        Catch ex As Exception
            Say($"WS {c.Kind} > id {c.UserId} failed: {ex.Message}")
        End Try
    End Function
End Module
