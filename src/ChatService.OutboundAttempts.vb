' Wraps the server's outbound-calling endpoints for the logged-in session: starting a call attempt
' for a campaign contact, saving that attempt's outcome, and fetching campaign and performance
' summaries. Each method checks IsLoggedIn, serializes an anonymous object with snake_case names,
' sends it through the shared _httpClient to _baseUrl and reads the reply with JsonDocument.
' Network and parse failures do not escape as exceptions; they come back as a Message on the
' result or, for the summary, as whatever was filled before the failure. The AttemptId from a
' start is what the save takes, and the save rejects ids of zero or less, which a failed start
' leaves.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

Partial Public Class ChatService
    Implements IDisposable

    ''' <summary>
    ''' Asks the server to begin a call to one contact and returns the attempt id and the number to
    ''' dial. Success is True only when the reply parses and carries an attempt_id above zero; a
    ''' success status without one leaves Success False with an empty Message.
    ''' </summary>
    Public Async Function StartOutboundAttemptAsync(campaignId As Integer, contactId As Integer, Optional callUniqueId As String = "") As Task(Of OutboundStartResult)
        Dim result As New OutboundStartResult With {.Success = False, .AttemptId = 0, .Message = ""}
        ' Rejects before any network call, e.g. campaignId 0 or a logged-out session returns
        ' "Invalid request." with AttemptId 0.
        If Not IsLoggedIn OrElse campaignId <= 0 OrElse contactId <= 0 Then
            result.Message = "Invalid request."
            Return result
        End If

        Try
            ' If(callUniqueId, "") sends an empty string instead of null when the caller passes
            ' Nothing, so call_uniqueid is always a string in the body.
            Dim payloadJson As String = JsonSerializer.Serialize(New With {
                .contact_id = contactId,
                .call_uniqueid = If(callUniqueId, "")
            })
            Dim content As New StringContent(payloadJson, Encoding.UTF8, "application/json")
            Dim resp As HttpResponseMessage = Await _httpClient.PostAsync($"{_baseUrl}/api/obzvon/campaigns/{campaignId}/start_call/", content)
            Dim json As String = Await resp.Content.ReadAsStringAsync()
            ' For non-success statuses the body goes to ExtractApiMessage for the message text and
            ' no attempt fields are read.
            If Not resp.IsSuccessStatusCode Then
                result.Message = ExtractApiMessage(json)
                Return result
            End If

            ' A body that is not valid JSON throws here and ends up in the Catch below as a
            ' connection error message.
            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim attemptId As Integer
                If root.TryGetProperty("attempt_id", attemptId) Then
                    result.AttemptId = attemptId
                    result.Success = attemptId > 0
                End If

                Dim dialNumber As String = Nothing
                ' dial_number is read independently of attempt_id, so DialNumber can be set even
                ' when Success stays False.
                If root.TryGetProperty("dial_number", dialNumber) Then
                    result.DialNumber = If(dialNumber, "")
                End If
            End Using
        Catch ex As Exception
            ' Network, serialization and parse failures all land here, so callers get a single
            ' Message format instead of an exception.
            result.Message = $"Connection error: {ex.Message}"
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Posts the operator's outcome for an attempt: disposition, tags, comment, custom field
    ''' values, SIP status, timings and an optional retry delay. disposition_id and retry_delay_sec
    ''' are nullable and serialize as JSON null when not given, while Nothing lists and strings are
    ''' replaced by empty values.
    ''' </summary>
    Public Async Function SaveOutboundResultAsync(campaignId As Integer, attemptId As Integer, dispositionId As Integer?,
                                                  tagIds As List(Of Integer), comment As String,
                                                  fieldValues As List(Of OutboundFieldValue), sipStatus As String,
                                                  durationSec As Integer, wrapUpSec As Integer,
                                                  callUniqueId As String,
                                                  retryDelaySec As Integer?) As Task(Of OutboundSaveResult)
        Dim result As New OutboundSaveResult With {.Success = False, .Message = ""}
        ' Same guard as the start call; an attemptId of 0 from a failed start is refused here
        ' without contacting the server.
        If Not IsLoggedIn OrElse campaignId <= 0 OrElse attemptId <= 0 Then
            result.Message = "Invalid request."
            Return result
        End If

        Try
            ' Each field value is reshaped to a field_id/value pair; a Nothing list sends an empty
            ' array and a Nothing Value sends an empty string.
            Dim payloadValues As New List(Of Object)()
            If fieldValues IsNot Nothing Then
                For Each fv As OutboundFieldValue In fieldValues
                    payloadValues.Add(New With {.field_id = fv.FieldId, .value = If(fv.Value, "")})
                Next
            End If
            Dim payloadJson As String = JsonSerializer.Serialize(New With {
                .attempt_id = attemptId,
                .disposition_id = dispositionId,
                .tag_ids = If(tagIds, New List(Of Integer)()),
                .comment = If(comment, ""),
                .field_values = payloadValues,
                .sip_status = If(sipStatus, ""),
                .duration_sec = durationSec,
                .wrap_up_sec = wrapUpSec,
                .call_uniqueid = If(callUniqueId, ""),
                .retry_delay_sec = retryDelaySec
            })
            Dim content As New StringContent(payloadJson, Encoding.UTF8, "application/json")
            Dim resp As HttpResponseMessage = Await _httpClient.PostAsync($"{_baseUrl}/api/obzvon/campaigns/{campaignId}/save_result/", content)
            Dim json As String = Await resp.Content.ReadAsStringAsync()
            If Not resp.IsSuccessStatusCode Then
                result.Message = ExtractApiMessage(json)
                Return result
            End If

            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim status As String = Nothing
                ' The result of TryGetProperty is not checked: if status is absent it stays
                ' Nothing and String.Equals returns False, so only "ok" in any casing counts as
                ' success.
                root.TryGetProperty("status", status)
                result.Success = String.Equals(status, "ok", StringComparison.OrdinalIgnoreCase)

                Dim contactStatus As String = Nothing
                ' contact_status is passed through as sent; when absent, ContactStatus keeps its
                ' default.
                If root.TryGetProperty("contact_status", contactStatus) Then
                    result.ContactStatus = contactStatus
                End If
            End Using
        Catch ex As Exception
            result.Message = $"Connection error: {ex.Message}"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds a dashboard snapshot: per-campaign counts, the operator's and organisation's today
    ''' and total figures, and per-disposition counts for the operator. A logged-out session, a
    ''' non-success status or an error all return the summary object rather than throwing, so an
    ''' empty summary looks the same as a failed request.
    ''' </summary>
    Public Async Function GetOutboundSummaryAsync() As Task(Of OutboundSummary)
        Dim summary As New OutboundSummary
        If Not IsLoggedIn Then Return summary

        Try
            Dim resp As HttpResponseMessage = Await _httpClient.GetAsync($"{_baseUrl}/api/obzvon/summary/")
            Dim json As String = Await resp.Content.ReadAsStringAsync()
            If Not resp.IsSuccessStatusCode Then Return summary

            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim campaignsElem As JsonElement
                ' The ValueKind check skips a campaigns value that is not an array, such as null,
                ' rather than letting EnumerateArray throw.
                If root.TryGetProperty("campaigns", campaignsElem) AndAlso campaignsElem.ValueKind = JsonValueKind.Array Then
                    For Each item In campaignsElem.EnumerateArray()
                        Dim row As New OutboundSummaryRow
                        Dim id As Integer
                        ' Every property is optional; a missing one leaves that row field at its
                        ' default and the row is still added.
                        If item.TryGetProperty("id", id) Then row.Id = id
                        Dim name As String = Nothing
                        If item.TryGetProperty("name", name) Then row.Name = name
                        Dim total As Integer
                        If item.TryGetProperty("total", total) Then row.Total = total
                        Dim pending As Integer
                        If item.TryGetProperty("pending", pending) Then row.Pending = pending
                        Dim inProgress As Integer
                        If item.TryGetProperty("in_progress", inProgress) Then row.InProgress = inProgress
                        Dim completed As Integer
                        If item.TryGetProperty("completed", completed) Then row.Completed = completed
                        summary.Campaigns.Add(row)
                    Next
                End If

                Dim operatorElem As JsonElement
                ' Operator figures go to the unprefixed properties and include a name; the org
                ' block below reads the same counter keys into the Org-prefixed properties.
                If root.TryGetProperty("operator", operatorElem) Then
                    Dim opName As String = Nothing
                    If operatorElem.TryGetProperty("name", opName) Then summary.OperatorName = opName
                    Dim attemptsToday As Integer
                    If operatorElem.TryGetProperty("attempts_today", attemptsToday) Then summary.AttemptsToday = attemptsToday
                    Dim completedToday As Integer
                    If operatorElem.TryGetProperty("completed_today", completedToday) Then summary.CompletedToday = completedToday
                    Dim talkToday As Integer
                    ' Talk and wrap-up values are stored in seconds as sent, with no conversion.
                    If operatorElem.TryGetProperty("talk_time_sec", talkToday) Then summary.TalkTimeSec = talkToday
                    Dim wrapToday As Integer
                    If operatorElem.TryGetProperty("wrap_up_sec", wrapToday) Then summary.WrapUpSec = wrapToday
                    Dim attemptsTotal As Integer
                    If operatorElem.TryGetProperty("attempts_total", attemptsTotal) Then summary.AttemptsTotal = attemptsTotal
                    Dim completedTotal As Integer
                    If operatorElem.TryGetProperty("completed_total", completedTotal) Then summary.CompletedTotal = completedTotal
                    Dim talkTotal As Integer
                    If operatorElem.TryGetProperty("talk_time_total_sec", talkTotal) Then summary.TalkTimeTotalSec = talkTotal
                    Dim wrapTotal As Integer
                    If operatorElem.TryGetProperty("wrap_up_total_sec", wrapTotal) Then summary.WrapUpTotalSec = wrapTotal
                End If

                Dim orgElem As JsonElement
                If root.TryGetProperty("org", orgElem) Then
                    Dim attemptsToday As Integer
                    If orgElem.TryGetProperty("attempts_today", attemptsToday) Then summary.OrgAttemptsToday = attemptsToday
                    Dim completedToday As Integer
                    If orgElem.TryGetProperty("completed_today", completedToday) Then summary.OrgCompletedToday = completedToday
                    Dim talkToday As Integer
                    If orgElem.TryGetProperty("talk_time_sec", talkToday) Then summary.OrgTalkTimeSec = talkToday
                    Dim wrapToday As Integer
                    If orgElem.TryGetProperty("wrap_up_sec", wrapToday) Then summary.OrgWrapUpSec = wrapToday
                    Dim attemptsTotal As Integer
                    If orgElem.TryGetProperty("attempts_total", attemptsTotal) Then summary.OrgAttemptsTotal = attemptsTotal
                    Dim completedTotal As Integer
                    If orgElem.TryGetProperty("completed_total", completedTotal) Then summary.OrgCompletedTotal = completedTotal
                    Dim talkTotal As Integer
                    If orgElem.TryGetProperty("talk_time_total_sec", talkTotal) Then summary.OrgTalkTimeTotalSec = talkTotal
                    Dim wrapTotal As Integer
                    If orgElem.TryGetProperty("wrap_up_total_sec", wrapTotal) Then summary.OrgWrapUpTotalSec = wrapTotal
                End If

                Dim dispElem As JsonElement
                ' operator_results feeds DispositionStats, one row per disposition with its today
                ' and total counts, guarded by the same array check as campaigns.
                If root.TryGetProperty("operator_results", dispElem) AndAlso dispElem.ValueKind = JsonValueKind.Array Then
                    For Each item In dispElem.EnumerateArray()
                        Dim row As New OutboundDispositionSummary
                        Dim id As Integer
                        If item.TryGetProperty("id", id) Then row.Id = id
                        Dim name As String = Nothing
                        If item.TryGetProperty("name", name) Then row.Name = name
                        Dim today As Integer
                        If item.TryGetProperty("today", today) Then row.Today = today
                        Dim total As Integer
                        If item.TryGetProperty("total", total) Then row.Total = total
                        summary.DispositionStats.Add(row)
                    Next
                End If
            End Using
        Catch ex As Exception
            ' Ignore errors and return what was read so far.
        End Try

        ' If an exception stopped parsing midway, e.g. inside the operator block, the campaign
        ' rows already added and fields already set are kept, so the summary can be partial.
        Return summary
    End Function

End Class
