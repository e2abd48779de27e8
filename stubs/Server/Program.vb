' Stand-in for the OmniPhone back-end (the operator portal's HTTP API, the /ws/chat/ and
' /ws/supervisor/ WebSockets) together with the SIP PBX of SipPbx.vb. Everything listens on
' 127.0.0.1 only and prints each request, WebSocket frame and call event it handles.
' Usage: dotnet run --project stubs/Server -- [httpPort] [sipPort]   (defaults 8765 and 5060)
Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports System.Threading

Module Program
    Public Data As Store
    Public Pbx As SipPbx
    Public HttpPort As Integer = 8765
    Public SipPort As Integer = 5060
    Public RecordingsDir As String = Path.Combine(Path.GetTempPath(), "omniserver-recordings")

    Sub Main(args As String())
        If args.Length > 0 Then HttpPort = Integer.Parse(args(0))
        If args.Length > 1 Then SipPort = Integer.Parse(args(1))

        Data = Store.Load(Path.Combine(AppContext.BaseDirectory, "seed.json"))
        Directory.CreateDirectory(RecordingsDir)

        Pbx = New SipPbx(SipPort, AddressOf SipPasswordOf)
        AddHandler Pbx.Log, Sub(text) Say("[pbx] " & text)
        AddHandler Pbx.QueueChanged, AddressOf OnQueueChanged
        AddHandler Pbx.CallEnded, AddressOf OnCallEnded
        Pbx.Start()

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{HttpPort}/")
        listener.Prefixes.Add($"http://localhost:{HttpPort}/")
        listener.Start()
        Say($"OmniServer: HTTP+WS on http://127.0.0.1:{HttpPort}/, SIP on 127.0.0.1:{SipPort}, recordings in {RecordingsDir}")
        Say("Operators: " & String.Join(", ", Data.Operators.Select(Function(o) $"{o.Username}/{o.Password} ext {o.Extension}/{o.SipPassword} ({o.Role})")))
        Say("Commands: ring <ext> <number> [hangup_after_sec] | state")

        Dim acceptThread As New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True}
        acceptThread.Start()

        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            RunCommand(line.Trim())
            line = Console.ReadLine()
        End While
        ' Without a console (stdin closed) the server keeps running until it is killed.
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Sub AcceptLoop(listener As HttpListener)
        While True
            Dim ctx = listener.GetContext()
            Task.Run(Function() Api.HandleAsync(ctx))
        End While
    End Sub

    Private Sub RunCommand(line As String)
        Dim parts = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return
        Select Case parts(0).ToLowerInvariant()
            Case "ring"
                If parts.Length < 3 Then
                    Say("usage: ring <ext> <number> [hangup_after_sec]")
                    Return
                End If
                Dim after As Integer = 0
                If parts.Length > 3 Then Integer.TryParse(parts(3), after)
                Ring(parts(1), parts(2), "", after)
            Case "state"
                Say(JsonSerializer.Serialize(StateSnapshot(), Store.Json))
            Case Else
                Say("unknown command: " & line)
        End Select
    End Sub

    ' Plays an outside caller: the PBX rings the extension and the caller waits in the queue.
    Public Sub Ring(ext As String, number As String, name As String, hangupAfter As Integer)
        If String.IsNullOrEmpty(name) Then
            SyncLock Data.Sync
                Dim known = Data.Phonebook.FirstOrDefault(Function(p) p.Mobile = number OrElse p.Work = number OrElse p.Internal = number)
                name = If(known Is Nothing, "", known.Name)
            End SyncLock
        End If
        Say($"[ring] outside caller {number} '{name}' -> ext {ext}, hangup_after={hangupAfter}")
        ' Unlike a working PBX, which takes outside calls from its lines, this server starts an
        ' incoming call only when Ring is called, as the ring console command does; the caller
        ' then exists only inside SipPbx.
        Pbx.RingOperator(ext, number, name, hangupAfter)
    End Sub

    Public Function StateSnapshot() As Object
        Dim online As List(Of Integer) = Hub.OnlineUserIds()
        Dim ops As New List(Of Object)
        Dim recordings As List(Of Recording)
        SyncLock Data.Sync
            recordings = Data.Recordings.ToList()
            For Each o In Data.Operators
                ops.Add(New Dictionary(Of String, Object) From {
                    {"id", o.Id}, {"username", o.Username}, {"extension", o.Extension},
                    {"paused", o.Paused}, {"chat_online", online.Contains(o.Id)}})
            Next
        End SyncLock
        Return New Dictionary(Of String, Object) From {
            {"registered", Pbx.Registered},
            {"waiting", Pbx.Waiting},
            {"missed", Pbx.Missed},
            {"calls", Pbx.Calls},
            {"operators", ops},
            {"recordings", recordings}}
    End Function

    Private Function SipPasswordOf(ext As String) As String
        SyncLock Data.Sync
            Dim o = Data.FindByExtension(ext)
            Return If(o Is Nothing, Nothing, o.SipPassword)
        End SyncLock
    End Function

    Private Sub OnQueueChanged(waitingCount As Integer)
        Say($"[queue] waiting_count={waitingCount}")
        Hub.BroadcastSupervisor(New Dictionary(Of String, Object) From {
            {"type", "ami_event"},
            {"payload", New Dictionary(Of String, Object) From {
                {"event_name", "QueueUpdate"},
                {"data", New Dictionary(Of String, Object) From {{"waiting_count", waitingCount}}}}}})
    End Sub

    Private Sub OnCallEnded(r As CallRecord)
        Say($"[call end] ext {r.Extension} {r.Direction} {r.Number} answered={r.Answered} talk={r.TalkSeconds}s channel={r.Channel} uniqueid={r.UniqueId}")
        ' The Hangup event sent here carries only Channel and Uniqueid, copied from the CallRecord
        ' that SipPbx builds when the call ends.
        Hub.BroadcastSupervisor(New Dictionary(Of String, Object) From {
            {"type", "ami_event"},
            {"payload", New Dictionary(Of String, Object) From {
                {"event_name", "Hangup"},
                {"data", New Dictionary(Of String, Object) From {{"Channel", r.Channel}, {"Uniqueid", r.UniqueId}}}}}})
    End Sub

    Public Sub Say(line As String)
        Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {line}")
    End Sub

    Public Function ToJson(value As Object) As String
        Return JsonSerializer.Serialize(value, Store.Json)
    End Function

    Public Function Iso(t As DateTime) As String
        Return t.ToString("yyyy-MM-ddTHH:mm:sszzz")
    End Function

    Public Function Cut(text As String, Optional max As Integer = 300) As String
        If text Is Nothing Then Return ""
        text = text.Replace(vbCr, "").Replace(vbLf, " ")
        Return If(text.Length > max, text.Substring(0, max) & "…", text)
    End Function
End Module
