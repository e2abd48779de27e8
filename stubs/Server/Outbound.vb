' Stand-in for the back-end's outbound calling ("obzvon") API: campaigns, their config, handing
' out contacts, call attempts with their results, the summary and the campaign status switch.
Imports System.Text.Json

Public Module Outbound

    Public Function CampaignList() As Reply
        SyncLock Data.Sync
            Return Ok(New Dictionary(Of String, Object) From {{"campaigns", Data.Campaigns.Select(Function(c) CampaignJson(c)).ToList()}})
        End SyncLock
    End Function

    Public Function Config(id As Integer) As Reply
        SyncLock Data.Sync
            Dim c = Find(id)
            If c Is Nothing Then Return Fail(404, "Кампания не найдена")
            ' The client neither filters nor sorts, so only active items go out, in order.
            Return Ok(New Dictionary(Of String, Object) From {
                {"campaign", CampaignJson(c)},
                {"dispositions", c.Dispositions.Where(Function(d) d.IsActive).OrderBy(Function(d) d.SortOrder).ToList()},
                {"tags", c.Tags.Where(Function(t) t.IsActive).OrderBy(Function(t) t.SortOrder).ToList()},
                {"fields", c.Fields.OrderBy(Function(f) f.SortOrder).ToList()}})
        End SyncLock
    End Function

    Public Function NextContact(op As OperatorInfo, id As Integer) As Reply
        SyncLock Data.Sync
            Dim c = Find(id)
            If c Is Nothing Then Return Fail(404, "Кампания не найдена")
            If c.Status <> "active" Then Return Fail(409, "Кампания на паузе")
            ' A contact this operator still holds goes back to the pool; the search starts after it,
            ' so "next" moves on.
            Dim start = 0
            Dim held = c.Contacts.FirstOrDefault(Function(x) x.Status = "in_progress" AndAlso x.HeldBy = op.Id)
            If held IsNot Nothing Then
                held.Status = "pending"
                held.HeldBy = 0
                start = c.Contacts.IndexOf(held) + 1
            End If
            Dim now = DateTime.Now
            Dim pick As OutContact = Nothing
            For i = 0 To c.Contacts.Count - 1
                Dim x = c.Contacts((start + i) Mod c.Contacts.Count)
                If x.Status = "pending" AndAlso (x.NextCallAt Is Nothing OrElse x.NextCallAt.Value <= now) Then
                    pick = x
                    Exit For
                End If
            Next
            If pick Is Nothing Then Return Ok(New Dictionary(Of String, Object) From {{"status", "empty"}})
            pick.Status = "in_progress"
            pick.HeldBy = op.Id
            Say($"obzvon: contact {pick.Id} '{pick.FullName}' -> {op.Username}")
            Return Ok(New Dictionary(Of String, Object) From {
                {"contact", ContactJson(pick)},
                {"field_values", pick.FieldValues.ToList()}})
        End SyncLock
    End Function

    Public Function Attempts(id As Integer, contactId As Integer) As Reply
        SyncLock Data.Sync
            Dim c = Find(id)
            If c Is Nothing Then Return Fail(404, "Кампания не найдена")
            Dim list = Data.Attempts.Where(Function(a) a.CampaignId = id AndAlso a.ContactId = contactId).Select(Function(a) CObj(New Dictionary(Of String, Object) From {
                {"id", a.Id}, {"started_at", Iso(a.StartedAt)}, {"ended_at", If(a.EndedAt.HasValue, Iso(a.EndedAt.Value), Nothing)},
                {"sip_status", a.SipStatus}, {"duration_sec", a.DurationSec}, {"wrap_up_sec", a.WrapUpSec},
                {"disposition", DispositionName(c, a.DispositionId)}, {"operator_name", OperatorName(a.OperatorId)},
                {"comment", a.Comment}})).ToList()
            Return Ok(New Dictionary(Of String, Object) From {{"attempts", list}})
        End SyncLock
    End Function

    Public Function StartCall(op As OperatorInfo, id As Integer, body As JsonElement) As Reply
        Dim contactId = Int(body, "contact_id")
        SyncLock Data.Sync
            Dim c = Find(id)
            If c Is Nothing Then Return Fail(404, "Кампания не найдена")
            If c.Status <> "active" Then Return Fail(409, "Кампания на паузе")
            Dim contact = c.Contacts.FirstOrDefault(Function(x) x.Id = contactId)
            If contact Is Nothing Then Return Fail(404, "Контакт не найден")
            If contact.Status = "completed" Then Return Fail(409, "Контакт уже обработан")
            Dim a As New Attempt With {
                .Id = Data.NextId(Data.Attempts, Function(x) x.Id), .CampaignId = id, .ContactId = contactId,
                .OperatorId = op.Id, .StartedAt = DateTime.Now, .CallUniqueid = If(Str(body, "call_uniqueid"), "")}
            Data.Attempts.Add(a)
            contact.AttemptsCount += 1
            contact.Status = "in_progress"
            contact.HeldBy = op.Id
            Say($"obzvon: attempt {a.Id} for contact {contact.Id} by {op.Username}, dialing {contact.Phone}")
            Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}, {"attempt_id", a.Id}, {"dial_number", contact.Phone}})
        End SyncLock
    End Function

    Public Function SaveResult(op As OperatorInfo, id As Integer, body As JsonElement) As Reply
        Dim attemptId = Int(body, "attempt_id")
        SyncLock Data.Sync
            Dim c = Find(id)
            If c Is Nothing Then Return Fail(404, "Кампания не найдена")
            Dim a = Data.Attempts.FirstOrDefault(Function(x) x.Id = attemptId AndAlso x.CampaignId = id)
            If a Is Nothing Then Return Fail(404, "Попытка не найдена")
            If a.EndedAt.HasValue Then Return Fail(409, "Результат уже сохранён")
            Dim dispId = IntOrNull(body, "disposition_id")
            Dim disp = c.Dispositions.FirstOrDefault(Function(d) d.IsActive AndAlso dispId.HasValue AndAlso d.Id = dispId.Value)
            If disp Is Nothing AndAlso c.Dispositions.Any(Function(d) d.IsActive) Then Return Fail(400, "Выберите результат звонка")

            a.EndedAt = DateTime.Now
            a.DispositionId = If(disp Is Nothing, Nothing, CType(disp.Id, Integer?))
            a.IsFinal = disp IsNot Nothing AndAlso disp.IsFinal
            a.Comment = If(Str(body, "comment"), "")
            a.SipStatus = If(Str(body, "sip_status"), "")
            a.DurationSec = Int(body, "duration_sec")
            a.WrapUpSec = Int(body, "wrap_up_sec")
            a.CallUniqueid = If(Str(body, "call_uniqueid"), "")
            Dim tagIds As JsonElement
            If body.TryGetProperty("tag_ids", tagIds) AndAlso tagIds.ValueKind = JsonValueKind.Array Then
                a.TagIds = tagIds.EnumerateArray().Where(Function(t) t.ValueKind = JsonValueKind.Number).Select(Function(t) t.GetInt32()).ToList()
            End If

            Dim contact = c.Contacts.First(Function(x) x.Id = a.ContactId)
            Dim values As JsonElement
            If body.TryGetProperty("field_values", values) AndAlso values.ValueKind = JsonValueKind.Array Then
                For Each v In values.EnumerateArray()
                    Dim fieldId = Int(v, "field_id")
                    contact.FieldValues.RemoveAll(Function(f) f.FieldId = fieldId)
                    contact.FieldValues.Add(New FieldValue With {.FieldId = fieldId, .Value = If(Str(v, "value"), "")})
                Next
            End If
            contact.HeldBy = 0
            If a.IsFinal OrElse (c.MaxAttempts > 0 AndAlso contact.AttemptsCount >= c.MaxAttempts) Then
                contact.Status = "completed"
                contact.NextCallAt = Nothing
            Else
                contact.Status = "pending"
                contact.NextCallAt = DateTime.Now.AddSeconds(If(IntOrNull(body, "retry_delay_sec"), 0))
            End If
            Say($"obzvon: attempt {a.Id} saved by {op.Username}: disposition={If(disp Is Nothing, "-", disp.Name)} sip_status={a.SipStatus} " &
                $"duration={a.DurationSec}s uniqueid={a.CallUniqueid} -> contact {contact.Id} {contact.Status}")
            Return Ok(New Dictionary(Of String, Object) From {{"status", "ok"}, {"contact_status", contact.Status}})
        End SyncLock
    End Function

    Public Function Summary(op As OperatorInfo) As Reply
        SyncLock Data.Sync
            Dim rows = Data.Campaigns.Select(Function(c) CObj(New Dictionary(Of String, Object) From {
                {"id", c.Id}, {"name", c.Name}, {"total", c.Contacts.Count},
                {"pending", c.Contacts.Where(Function(x) x.Status = "pending").Count()},
                {"in_progress", c.Contacts.Where(Function(x) x.Status = "in_progress").Count()},
                {"completed", c.Contacts.Where(Function(x) x.Status = "completed").Count()}})).ToList()
            Dim mine = Data.Attempts.Where(Function(a) a.OperatorId = op.Id).ToList()
            Dim opTotals = Totals(mine)
            opTotals("name") = op.FullName
            Dim today = DateTime.Today
            Dim results As New List(Of Object)
            For Each c In Data.Campaigns
                For Each d In c.Dispositions.Where(Function(x) x.IsActive).OrderBy(Function(x) x.SortOrder)
                    Dim withD = mine.Where(Function(a) a.CampaignId = c.Id AndAlso a.DispositionId.GetValueOrDefault() = d.Id).ToList()
                    results.Add(New Dictionary(Of String, Object) From {
                        {"id", d.Id}, {"name", d.Name}, {"today", withD.Where(Function(a) a.StartedAt.Date = today).Count()}, {"total", withD.Count}})
                Next
            Next
            Return Ok(New Dictionary(Of String, Object) From {
                {"campaigns", rows}, {"operator", opTotals}, {"org", Totals(Data.Attempts)}, {"operator_results", results}})
        End SyncLock
    End Function

    Public Function SetStatus(op As OperatorInfo, id As Integer, body As JsonElement) As Reply
        Dim status = Str(body, "status")
        If status <> "active" AndAlso status <> "paused" Then Return Fail(400, "status must be active or paused")
        If Not IsManager(op) Then Return Fail(403, "Недостаточно прав")
        SyncLock Data.Sync
            Dim c = Find(id)
            If c Is Nothing Then Return Fail(404, "Кампания не найдена")
            c.Status = status
            Say($"obzvon: campaign {c.Id} '{c.Name}' -> {status} by {op.Username}")
            Return Ok(New Dictionary(Of String, Object) From {{"campaign", CampaignJson(c)}})
        End SyncLock
    End Function

    ' ---- helpers (callers hold Data.Sync) ----

    Private Function Find(id As Integer) As Campaign
        Return Data.Campaigns.FirstOrDefault(Function(c) c.Id = id)
    End Function

    Private Function CampaignJson(c As Campaign) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"id", c.Id}, {"name", c.Name}, {"status", c.Status}, {"mode", c.Mode}, {"max_attempts", c.MaxAttempts},
            {"retry_delays", c.RetryDelays}, {"call_window_start", c.CallWindowStart}, {"call_window_end", c.CallWindowEnd},
            {"call_window_days", c.CallWindowDays}}
    End Function

    Private Function ContactJson(x As OutContact) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"id", x.Id}, {"full_name", x.FullName}, {"phone", x.Phone}, {"status", x.Status},
            {"attempts_count", x.AttemptsCount}, {"next_call_at", If(x.NextCallAt.HasValue, Iso(x.NextCallAt.Value), Nothing)}}
    End Function

    Private Function Totals(list As IEnumerable(Of Attempt)) As Dictionary(Of String, Object)
        Dim today = DateTime.Today
        Dim t = list.Where(Function(a) a.StartedAt.Date = today).ToList()
        Return New Dictionary(Of String, Object) From {
            {"attempts_today", t.Count}, {"completed_today", t.Where(Function(a) a.IsFinal).Count()},
            {"talk_time_sec", t.Sum(Function(a) a.DurationSec)}, {"wrap_up_sec", t.Sum(Function(a) a.WrapUpSec)},
            {"attempts_total", list.Count()}, {"completed_total", list.Where(Function(a) a.IsFinal).Count()},
            {"talk_time_total_sec", list.Sum(Function(a) a.DurationSec)}, {"wrap_up_total_sec", list.Sum(Function(a) a.WrapUpSec)}}
    End Function

    Private Function DispositionName(c As Campaign, id As Integer?) As String
        If Not id.HasValue Then Return ""
        Dim d = c.Dispositions.FirstOrDefault(Function(x) x.Id = id.Value)
        Return If(d Is Nothing, "", d.Name)
    End Function

    Private Function OperatorName(id As Integer) As String
        Dim o = Data.FindOperator(id)
        Return If(o Is Nothing, "", o.FullName)
    End Function
End Module
