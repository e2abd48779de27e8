' Stand-in for the back-end's HTTP API (backend-api.md section 2) plus admin endpoints for
' tests: POST /admin/ring/?ext=&from=[&name=][&hangup_after=], GET /admin/state/ and
' POST /admin/app_update/?update_enabled=&latest_version=[&download_url=][&release_notes=] (the admin's
' app-update setting).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public Class Reply
    Public Property Status As Integer
    Public Property Body As Object
End Class

Public Module Api
    Private ReadOnly ManagerRoles As String() = {"manager", "supervisor", "admin"}

    Public Async Function HandleAsync(ctx As HttpListenerContext) As Task
        Dim req = ctx.Request
        Dim path = req.Url.AbsolutePath
        Try
            If path = "/ws/chat/" OrElse path = "/ws/supervisor/" Then
                Dim wsOp = SessionOperator(req)
                Say($"HTTP {req.HttpMethod} {path} websocket={req.IsWebSocketRequest} user={If(wsOp Is Nothing, "-", wsOp.Username)}")
                If wsOp Is Nothing OrElse Not req.IsWebSocketRequest Then
                    Write(ctx, New Reply With {.Status = If(wsOp Is Nothing, 401, 400), .Body = Msg("WebSocket handshake with a valid sessionid cookie required")})
                    Return
                End If
                Await Hub.RunSocketAsync(ctx, If(path = "/ws/chat/", "chat", "supervisor"), wsOp)
                Return
            End If

            Dim raw As Byte()
            Using ms As New MemoryStream()
                Await req.InputStream.CopyToAsync(ms)
                raw = ms.ToArray()
            End Using
            Dim isMultipart = If(req.ContentType, "").StartsWith("multipart/", StringComparison.OrdinalIgnoreCase)
            Dim text = If(isMultipart, $"<multipart {raw.Length} bytes>", Encoding.UTF8.GetString(raw))
            Dim op = SessionOperator(req)
            Say($"HTTP {req.HttpMethod} {req.Url.PathAndQuery} user={If(op Is Nothing, "-", op.Username)} {Cut(text)}")

            Dim reply As Reply
            Dim body As JsonElement = Nothing
            If Not isMultipart Then
                Try
                    body = JsonDocument.Parse(If(String.IsNullOrWhiteSpace(text), "{}", text)).RootElement
                Catch ex As JsonException
                    Write(ctx, Fail(400, "Invalid JSON body"))
                    Return
                End Try
            End If
            reply = Route(req, path, op, body, raw)
            Write(ctx, reply)
        Catch ex As Exception
            Say($"HTTP {req.HttpMethod} {path} error: {ex}")
            Try
                Write(ctx, Fail(500, ex.Message))
            Catch
            End Try
        End Try
    End Function

    Private Function Route(req As HttpListenerRequest, path As String, op As OperatorInfo, body As JsonElement, raw As Byte()) As Reply
        Dim method = req.HttpMethod.ToUpperInvariant()
        Dim q = req.QueryString

        If path.StartsWith("/admin/") Then
            If Not IPAddress.IsLoopback(req.RemoteEndPoint.Address) Then Return Fail(403, "Loopback only")
            Select Case $"{method} {path}"
                Case "POST /admin/ring/"
                    If String.IsNullOrEmpty(q("ext")) OrElse String.IsNullOrEmpty(q("from")) Then Return Fail(400, "ext and from are required")
                    Dim after As Integer = 0
                    Integer.TryParse(q("hangup_after"), after)
                    Program.Ring(q("ext"), q("from"), q("name"), after)
                    Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}})
                Case "GET /admin/state/"
                    Return Ok(StateSnapshot())
                Case "POST /admin/app_update/"
                    SyncLock Data.Sync
                        Data.AppUpdate.UpdateEnabled = q("update_enabled") = "1"
                        Data.AppUpdate.LatestVersion = If(q("latest_version"), Data.AppUpdate.LatestVersion)
                        Data.AppUpdate.DownloadUrl = If(q("download_url"), "")
                        Data.AppUpdate.ReleaseNotes = If(q("release_notes"), "")
                    End SyncLock
                    Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}})
            End Select
            Return Fail(404, "Not found")
        End If

        If method = "POST" AndAlso path = "/api/login/" Then Return Login(body)
        If op Is Nothing Then Return Fail(401, "Authentication required")

        Select Case $"{method} {path}"
            Case "GET /api/app_update/" : Return AppUpdate()
            Case "GET /api/contacts/" : Return Contacts(op)
            Case "GET /api/chat/history/" : Return History(op, ToInt(q("partner_id")))
            Case "GET /api/announcements/" : Return Announcements()
            Case "POST /api/announcements/create/" : Return CreateAnnouncement(op, body)
            Case "GET /api/phonebook/" : Return PhonebookList()
            Case "POST /api/phonebook/" : Return PhonebookSave(0, body)
            Case "GET /api/tags/" : Return Tags()
            Case "POST /api/save_tag/" : Return SaveTag(op, body)
            Case "POST /api/call_control/" : Return CallControl(body)
            Case "POST /api/call_reject/" : Return CallReject(op, body)
            Case "GET /api/stats/" : Return Stats(op)
            Case "GET /api/queue_details/" : Return QueueDetails()
            Case "GET /api/missed_calls/" : Return MissedCalls(ToInt(q("limit")))
            Case "POST /api/recordings/upload/" : Return UploadRecording(op, req.ContentType, raw)
            Case "GET /api/obzvon/campaigns/" : Return Outbound.CampaignList()
            Case "GET /api/obzvon/summary/" : Return Outbound.Summary(op)
        End Select

        Dim m = Regex.Match(path, "^/api/phonebook/(\d+)/$")
        If m.Success Then
            Dim id = Integer.Parse(m.Groups(1).Value)
            If method = "PUT" Then Return PhonebookSave(id, body)
            If method = "DELETE" Then Return PhonebookDelete(id)
            Return Fail(405, "Method not allowed")
        End If

        m = Regex.Match(path, "^/api/obzvon/campaigns/(\d+)/([a-z_]+)/$")
        If m.Success Then
            Dim id = Integer.Parse(m.Groups(1).Value)
            Select Case $"{method} {m.Groups(2).Value}"
                Case "GET config" : Return Outbound.Config(id)
                Case "POST next_contact" : Return Outbound.NextContact(op, id)
                Case "GET attempts" : Return Outbound.Attempts(id, ToInt(q("contact_id")))
                Case "POST start_call" : Return Outbound.StartCall(op, id, body)
                Case "POST save_result" : Return Outbound.SaveResult(op, id, body)
                Case "POST status" : Return Outbound.SetStatus(op, id, body)
            End Select
        End If
        Return Fail(404, "Not found")
    End Function

    ' ---- login, update ----

    Private Function Login(body As JsonElement) As Reply
        Dim user = Str(body, "username")
        Dim pass = Str(body, "password")
        Dim op As OperatorInfo
        Dim token = Guid.NewGuid().ToString("N")
        SyncLock Data.Sync
            ' The program also logs in with the SIP extension and SIP password after registering.
            op = Data.Operators.FirstOrDefault(Function(o) (o.Username = user AndAlso o.Password = pass) OrElse
                                                   (o.Extension = user AndAlso o.SipPassword = pass))
            If op Is Nothing Then
                Return Ok(New Dictionary(Of String, Object) From {{"status", "error"}, {"message", "Неверный логин или пароль"}})
            End If
            Data.Sessions(token) = op.Id
            If op.FirstLoginAt Is Nothing OrElse op.FirstLoginAt.Value.Date <> DateTime.Today Then op.FirstLoginAt = DateTime.Now
        End SyncLock
        Return Ok(New Dictionary(Of String, Object) From {
            {"status", "ok"}, {"token", token}, {"operator_id", op.Id}, {"username", op.Username},
            {"full_name", op.FullName}, {"role", op.Role}, {"recording_mode", Data.RecordingMode},
            {"sip_config", New Dictionary(Of String, Object) From {
                {"username", op.Extension}, {"password", op.SipPassword},
                {"domain", "127.0.0.1"}, {"server", $"127.0.0.1:{SipPort}"}}}})
    End Function

    Private Function AppUpdate() As Reply
        Dim u = Data.AppUpdate
        Return Ok(New Dictionary(Of String, Object) From {
            {"status", "ok"}, {"update_enabled", u.UpdateEnabled}, {"latest_version", u.LatestVersion},
            {"minimum_version", u.MinimumVersion}, {"download_url", u.DownloadUrl}, {"release_notes", u.ReleaseNotes}})
    End Function

    ' ---- chat contacts, history, announcements ----

    Private Function Contacts(op As OperatorInfo) As Reply
        Dim online = Hub.OnlineUserIds()
        Dim list As New List(Of Object)
        SyncLock Data.Sync
            For Each o In Data.Operators.Where(Function(x) x.Id <> op.Id)
                Dim isOn = online.Contains(o.Id)
                Dim status = Hub.StatusOf(o, isOn)
                Dim unread = Data.Messages.Where(Function(m) m.SenderId = o.Id AndAlso m.RecipientId = op.Id AndAlso Not m.IsRead).Count()
                list.Add(New Dictionary(Of String, Object) From {
                    {"id", o.Id}, {"username", o.Username}, {"full_name", o.FullName}, {"extension", o.Extension},
                    {"unread_count", unread}, {"is_online", isOn}, {"status", status},
                    {"status_text", If(status = "paused", "На паузе", "")}})
            Next
        End SyncLock
        Return Ok(New Dictionary(Of String, Object) From {{"contacts", list}})
    End Function

    Private Function History(op As OperatorInfo, partnerId As Integer) As Reply
        SyncLock Data.Sync
            Dim items = Data.Messages.Where(Function(m) If(partnerId = 0, m.RecipientId = 0,
                (m.SenderId = op.Id AndAlso m.RecipientId = partnerId) OrElse (m.SenderId = partnerId AndAlso m.RecipientId = op.Id))).ToList()
            Return Ok(New Dictionary(Of String, Object) From {{"messages", items}})
        End SyncLock
    End Function

    Private Function Announcements() As Reply
        SyncLock Data.Sync
            Return Ok(New Dictionary(Of String, Object) From {{"announcements", Data.Announcements.OrderByDescending(Function(a) a.Id).ToList()}})
        End SyncLock
    End Function

    Private Function CreateAnnouncement(op As OperatorInfo, body As JsonElement) As Reply
        Dim title = Str(body, "title")
        Dim text = Str(body, "body")
        If String.IsNullOrWhiteSpace(title) AndAlso String.IsNullOrWhiteSpace(text) Then Return Fail(400, "Нужен заголовок или текст")
        Dim importance = Str(body, "importance")
        If Not {"normal", "high", "critical"}.Contains(importance) Then importance = "normal"
        Dim a As Announcement
        SyncLock Data.Sync
            a = New Announcement With {
                .Id = Data.NextId(Data.Announcements, Function(x) x.Id), .Title = If(title, ""), .Body = If(text, ""),
                .AuthorId = op.Id, .AuthorName = op.FullName, .Importance = importance, .IsPinned = False,
                .CreatedAt = Iso(DateTime.Now)}
            Data.Announcements.Add(a)
        End SyncLock
        Hub.SendToChat(Function(c) True, New Dictionary(Of String, Object) From {{"type", "announcement"}})
        Return New Reply With {.Status = 201, .Body = New Dictionary(Of String, Object) From {{"status", "ok"}, {"announcement", a}}}
    End Function

    ' ---- phonebook ----

    Private Function PhonebookList() As Reply
        SyncLock Data.Sync
            Return Ok(New Dictionary(Of String, Object) From {{"contacts", Data.Phonebook.OrderBy(Function(p) p.Name).ToList()}})
        End SyncLock
    End Function

    Private Function PhonebookSave(id As Integer, body As JsonElement) As Reply
        Dim name = If(Str(body, "name"), "").Trim()
        If name = "" Then Return Fail(400, "Имя контакта обязательно")
        SyncLock Data.Sync
            Dim entry As PhoneEntry
            If id = 0 Then
                entry = New PhoneEntry With {.Id = Data.NextId(Data.Phonebook, Function(p) p.Id)}
                Data.Phonebook.Add(entry)
            Else
                entry = Data.Phonebook.FirstOrDefault(Function(p) p.Id = id)
                If entry Is Nothing Then Return Fail(404, "Контакт не найден")
            End If
            entry.Name = name
            entry.Mobile = If(Str(body, "mobile"), "").Trim()
            entry.Work = If(Str(body, "work"), "").Trim()
            entry.Internal = If(If(Str(body, "internal_num"), Str(body, "internal")), "").Trim()
            Return New Reply With {.Status = If(id = 0, 201, 200), .Body = New Dictionary(Of String, Object) From {{"status", "ok"}, {"contact", entry}}}
        End SyncLock
    End Function

    Private Function PhonebookDelete(id As Integer) As Reply
        SyncLock Data.Sync
            If Data.Phonebook.RemoveAll(Function(p) p.Id = id) = 0 Then Return Fail(404, "Контакт не найден")
        End SyncLock
        Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}})
    End Function

    ' ---- call tags, call control, reject ----

    Private Function Tags() As Reply
        SyncLock Data.Sync
            Return Ok(New Dictionary(Of String, Object) From {{"force_tagging", Data.ForceTagging}, {"tags", Data.CallTags.ToList()}})
        End SyncLock
    End Function

    Private Function SaveTag(op As OperatorInfo, body As JsonElement) As Reply
        Dim tagId = Int(body, "tag_id")
        Dim callId = If(Str(body, "call_id"), "")
        Dim comment = If(Str(body, "comment"), "")
        Dim calls = Pbx.Calls
        If Not calls.Any(Function(c) c.UniqueId = callId) Then
            ' Unknown call id: bind the tag to the operator's latest call by time.
            Dim latest = calls.Where(Function(c) c.Extension = op.Extension).OrderByDescending(Function(c) c.StartedAt).FirstOrDefault()
            If latest Is Nothing Then Return Fail(400, $"call_id '{callId}' не найден")
            Say($"save_tag: call_id '{callId}' unknown, bound by time to {latest.UniqueId}")
            callId = latest.UniqueId
        End If
        SyncLock Data.Sync
            Dim tag = Data.CallTags.FirstOrDefault(Function(t) t.Id = tagId)
            If tag Is Nothing Then Return Fail(400, "Тег не найден")
            If Data.CallTags.Any(Function(t) t.ParentId.HasValue AndAlso t.ParentId.Value = tagId) Then Return Fail(400, "Выберите тег без вложенных")
            Data.TagSaves.Add(New TagSave With {.TagId = tagId, .CallId = callId, .Comment = comment, .OperatorId = op.Id, .SavedAt = DateTime.Now})
            Say($"save_tag: call {callId} tagged '{tag.Name}' by {op.Username} comment='{comment}'")
        End SyncLock
        Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}, {"call_id", callId}})
    End Function

    Private Function CallControl(body As JsonElement) As Reply
        Dim action = If(Str(body, "action"), "")
        Dim target = If(Str(body, "target_id"), "")
        If action <> "pause" AndAlso action <> "unpause" Then Return Fail(400, "action must be pause or unpause")
        Dim o As OperatorInfo
        SyncLock Data.Sync
            o = Data.Operators.FirstOrDefault(Function(x) x.Extension = target OrElse x.Username = target)
            If o Is Nothing Then Return Fail(404, $"Оператор '{target}' не найден")
            If action = "pause" AndAlso Not o.Paused Then
                o.Paused = True
                o.Pauses.Add(New PauseSpan With {.StartedAt = DateTime.Now})
            ElseIf action = "unpause" AndAlso o.Paused Then
                o.Paused = False
                o.Pauses.Last().EndedAt = DateTime.Now
            End If
        End SyncLock
        Say($"call_control: {o.Username} ({o.Extension}) {action}")
        Hub.SendOperatorStatus(o)
        Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}})
    End Function

    Private Function CallReject(op As OperatorInfo, body As JsonElement) As Reply
        SyncLock Data.Sync
            op.Rejected += 1
        End SyncLock
        Say($"call_reject: {op.Username} call_id={Str(body, "call_id")} caller={Str(body, "caller")}")
        Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}})
    End Function

    ' ---- stats, queue, missed ----

    Private Function Stats(op As OperatorInfo) As Reply
        Dim now = DateTime.Now
        Dim calls = Pbx.Calls.Where(Function(c) c.Extension = op.Extension AndAlso LocalTime(c.StartedAt).Date = now.Date).ToList()
        Dim inCalls = calls.Where(Function(c) c.Direction = "in").ToList()
        Dim outCalls = calls.Where(Function(c) c.Direction = "out").ToList()
        Dim inAnswered = inCalls.Where(Function(c) c.Answered).Count()
        Dim outAnswered = outCalls.Where(Function(c) c.Answered).Count()
        Dim talk = calls.Sum(Function(c) c.TalkSeconds)
        Dim away, wrap, work, rejected As Integer
        Dim shift As DateTime?
        SyncLock Data.Sync
            away = CInt(op.Pauses.Where(Function(p) p.StartedAt.Date = now.Date).Sum(Function(p) (If(p.EndedAt, now) - p.StartedAt).TotalSeconds))
            wrap = Data.Attempts.Where(Function(a) a.OperatorId = op.Id AndAlso a.StartedAt.Date = now.Date).Sum(Function(a) a.WrapUpSec)
            shift = op.FirstLoginAt
            rejected = op.Rejected
        End SyncLock
        If shift.HasValue Then work = CInt((now - shift.Value).TotalSeconds)
        Dim busy = talk + wrap
        Dim idle = Math.Max(0, work - busy - away)
        Dim s As New Dictionary(Of String, Object) From {
            {"total_calls", calls.Count}, {"total_answered", inAnswered + outAnswered}, {"total_pct", Pct(inAnswered + outAnswered, calls.Count)},
            {"incoming_total", inCalls.Count}, {"incoming_answered", inAnswered}, {"incoming_pct", Pct(inAnswered, inCalls.Count)},
            {"outgoing_total", outCalls.Count}, {"outgoing_answered", outAnswered}, {"outgoing_pct", Pct(outAnswered, outCalls.Count)},
            {"talk_time_sec", talk}, {"busy_time_sec", busy}, {"away_time_sec", away}, {"idle_time_sec", idle},
            {"rejected_total", rejected}, {"rejected_pct", Pct(rejected, inCalls.Count)},
            {"talk_pct", Pct(talk, work)}, {"busy_pct", Pct(busy, work)}, {"away_pct", Pct(away, work)}, {"idle_pct", Pct(idle, work)},
            {"work_time_sec", work},
            {"talk_time_str", Hms(talk)}, {"busy_time_str", Hms(busy)}, {"away_time_str", Hms(away)}, {"idle_time_str", Hms(idle)},
            {"start_shift", If(shift.HasValue, shift.Value.ToString("HH:mm"), "-")},
            {"work_time", If(shift.HasValue, $"{work \ 3600} ч {(work Mod 3600) \ 60} м", "-")}}
        Return Ok(New Dictionary(Of String, Object) From {{"stats", s}})
    End Function

    Private Function QueueDetails() As Reply
        Dim now = DateTime.Now
        Dim callers As New List(Of Object)
        Dim pos = 0
        For Each w In Pbx.Waiting.OrderBy(Function(x) x.Since)
            pos += 1
            callers.Add(New Dictionary(Of String, Object) From {
                {"position", pos}, {"wait", CInt(Math.Max(0, (now - LocalTime(w.Since)).TotalSeconds))},
                {"callerid_num", w.Number}, {"callerid_name", If(w.Name, "")}, {"dest", w.Extension}})
        Next
        Return Ok(New Dictionary(Of String, Object) From {
            {"status", "ok"},
            {"queues", New List(Of Object) From {New Dictionary(Of String, Object) From {{"name", "operators"}, {"callers", callers}}}}})
    End Function

    Private Function MissedCalls(limit As Integer) As Reply
        If limit < 1 OrElse limit > 300 Then limit = 100
        Dim all = Pbx.Missed.OrderByDescending(Function(x) x.At).ToList()
        Dim items = all.Take(limit).Select(Function(x) CObj(New Dictionary(Of String, Object) From {
            {"number", x.Number}, {"name", If(x.Name, "")}, {"wait", x.WaitSeconds}, {"time", LocalTime(x.At).ToString("HH:mm")}})).ToList()
        Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}, {"total", all.Count}, {"missed", items}})
    End Function

    ' ---- recording upload ----

    Private Function UploadRecording(op As OperatorInfo, contentType As String, raw As Byte()) As Reply
        Dim bm = Regex.Match(If(contentType, ""), "boundary=""?([^"";]+)""?")
        If Not bm.Success Then Return Fail(400, "multipart/form-data with a boundary expected")
        Dim fields As New Dictionary(Of String, String)
        Dim fileName As String = Nothing
        Dim fileData As Byte() = Nothing
        For Each part In SplitMultipart(raw, bm.Groups(1).Value)
            Dim headers = part.Item1
            Dim nameM = Regex.Match(headers, "(?:^|[;\s])name=""?([^"";\r\n]+)""?")
            Dim fileM = Regex.Match(headers, "filename\*?=""?([^"";\r\n]*)""?")
            If Not nameM.Success Then Continue For
            If fileM.Success Then
                fileName = Path.GetFileName(fileM.Groups(1).Value)
                fileData = part.Item2
            Else
                fields(nameM.Groups(1).Value) = Encoding.UTF8.GetString(part.Item2)
            End If
        Next
        If fileData Is Nothing Then Return Fail(400, "file part missing")
        If String.IsNullOrWhiteSpace(fileName) Then fileName = $"recording_{DateTime.Now:yyyyMMdd_HHmmss_fff}.flac"
        Dim target = Path.Combine(RecordingsDir, fileName)
        File.WriteAllBytes(target, fileData)
        Dim value = Function(k As String) If(fields.ContainsKey(k), fields(k), "")
        SyncLock Data.Sync
            Data.Recordings.Add(New Recording With {.FileName = fileName, .Size = fileData.Length, .CallId = value("call_id"),
                                .Direction = value("direction"), .Number = value("number"), .OperatorId = op.Id})
        End SyncLock
        Say($"recording stored: {target} ({fileData.Length} bytes) call_id={value("call_id")} sip_call_id={value("sip_call_id")} " &
            $"direction={value("direction")} number={value("number")} started_at={value("started_at")} duration_sec={value("duration_sec")}")
        Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}, {"file", fileName}, {"size", fileData.Length}})
    End Function

    ' Splits a multipart body into (headers, content) pairs.
    Private Function SplitMultipart(raw As Byte(), boundary As String) As List(Of Tuple(Of String, Byte()))
        Dim parts As New List(Of Tuple(Of String, Byte()))
        Dim delim = Encoding.ASCII.GetBytes("--" & boundary)
        Dim pos = IndexOf(raw, delim, 0)
        While pos >= 0
            Dim start = pos + delim.Length
            If start + 1 < raw.Length AndAlso raw(start) = AscW("-"c) AndAlso raw(start + 1) = AscW("-"c) Then Exit While
            start += 2 ' CRLF after the delimiter
            Dim nextPos = IndexOf(raw, delim, start)
            If nextPos < 0 Then Exit While
            Dim headerEnd = IndexOf(raw, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), start)
            If headerEnd < 0 OrElse headerEnd > nextPos Then Exit While
            Dim headers = Encoding.UTF8.GetString(raw, start, headerEnd - start)
            Dim contentStart = headerEnd + 4
            Dim contentLen = Math.Max(0, nextPos - 2 - contentStart) ' CRLF before the next delimiter
            Dim content(contentLen - 1) As Byte
            Array.Copy(raw, contentStart, content, 0, contentLen)
            parts.Add(Tuple.Create(headers, content))
            pos = nextPos
        End While
        Return parts
    End Function

    Private Function IndexOf(hay As Byte(), needle As Byte(), start As Integer) As Integer
        Dim i = Array.IndexOf(hay, needle(0), start)
        While i >= 0 AndAlso i <= hay.Length - needle.Length
            Dim j = 1
            While j < needle.Length AndAlso hay(i + j) = needle(j)
                j += 1
            End While
            If j = needle.Length Then Return i
            i = Array.IndexOf(hay, needle(0), i + 1)
        End While
        Return -1
    End Function

    ' ---- helpers ----

    Private Function SessionOperator(req As HttpListenerRequest) As OperatorInfo
        Dim cookie = req.Headers("Cookie")
        If String.IsNullOrEmpty(cookie) Then Return Nothing
        For Each pair In cookie.Split(";"c)
            Dim kv = pair.Trim().Split("="c, 2)
            If kv.Length = 2 AndAlso kv(0) = "sessionid" Then
                SyncLock Data.Sync
                    Dim id As Integer
                    If Data.Sessions.TryGetValue(kv(1), id) Then Return Data.FindOperator(id)
                End SyncLock
            End If
        Next
        Return Nothing
    End Function

    Private Sub Write(ctx As HttpListenerContext, reply As Reply)
        Dim text = ToJson(reply.Body)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        ctx.Response.StatusCode = reply.Status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
        Say($"  -> {reply.Status} {Cut(text)}")
    End Sub

    Public Function Ok(body As Object) As Reply
        Return New Reply With {.Status = 200, .Body = body}
    End Function

    Public Function Fail(status As Integer, message As String) As Reply
        Return New Reply With {.Status = status, .Body = Msg(message)}
    End Function

    Private Function Msg(message As String) As Object
        Return New Dictionary(Of String, Object) From {{"status", "error"}, {"message", message}}
    End Function

    Public Function IsManager(op As OperatorInfo) As Boolean
        Return ManagerRoles.Contains(If(op.Role, "").Trim().ToLowerInvariant())
    End Function

    ' JSON value as text (non-strings as raw JSON), Nothing when missing or null.
    Public Function Str(el As JsonElement, key As String) As String
        Dim v As JsonElement
        If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(key, v) Then Return Nothing
        Select Case v.ValueKind
            Case JsonValueKind.Null, JsonValueKind.Undefined : Return Nothing
            Case JsonValueKind.String : Return v.GetString()
            Case Else : Return v.GetRawText()
        End Select
    End Function

    Public Function IntOrNull(el As JsonElement, key As String) As Integer?
        Dim s = Str(el, key)
        Dim n As Integer
        If s IsNot Nothing AndAlso Integer.TryParse(s, n) Then Return n
        Return Nothing
    End Function

    Public Function Int(el As JsonElement, key As String) As Integer
        Return If(IntOrNull(el, key), 0)
    End Function

    Private Function ToInt(s As String) As Integer
        Dim n As Integer
        Integer.TryParse(s, n)
        Return n
    End Function

    Public Function LocalTime(t As DateTime) As DateTime
        Return If(t.Kind = DateTimeKind.Utc, t.ToLocalTime(), t)
    End Function

    Private Function Pct(part As Integer, whole As Integer) As Integer
        Return If(whole > 0, CInt(Math.Round(part * 100.0 / whole)), 0)
    End Function

    Private Function Hms(sec As Integer) As String
        Return $"{sec \ 3600}:{(sec Mod 3600) \ 60:00}:{sec Mod 60:00}"
    End Function
End Module
