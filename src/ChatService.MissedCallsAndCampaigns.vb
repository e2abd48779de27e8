' Reads missed calls and outbound campaign data from the server's HTTP API and turns the JSON
' replies into result objects. Each method first checks IsLoggedIn, then sends a request through
' the shared _httpClient to a path under _baseUrl and parses the body with JsonDocument, handing
' each array item to a Parse helper. The list and config methods report failure only by returning
' an empty or partly filled result. GetOutboundNextContactAsync reports failure through its
' Success, IsEmpty and Message fields instead.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports NAudio.Wave
Imports SIPSorcery.Net
Imports SIPSorcery.SIP
Imports SIPSorcery.SIP.App
Imports SIPSorceryMedia.Abstractions

Partial Public Class ChatService

    Public Async Function GetMissedCallsAsync(Optional limit As Integer = 100) As Task(Of MissedCallsResult)
        ' Callers get this object on every path, so they can read Items and Total without a null
        ' check.
        Dim result As New MissedCallsResult() With {
            .Items = New List(Of MissedCallEntry)(),
            .Total = 0
        }
        Try
            If Not IsLoggedIn Then Return result
            ' Clamps the requested limit to 1..300 before it goes into the query string, so 0
            ' becomes 1 and 500 becomes 300.
            Dim safeLimit = Math.Max(1, Math.Min(300, limit))
            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/missed_calls/?limit={safeLimit}")
            ' The body is read before the status check, but a failed status discards it.
            Dim json = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then Return result
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim status As String = Nothing
                JsonElementExtensions.TryGetProperty(root, "status", status)
                ' The status is compared case-insensitively, so "OK" also passes. A missing status
                ' leaves Nothing, which fails the test and returns an empty result.
                If Not String.Equals(status, "ok", StringComparison.OrdinalIgnoreCase) Then Return result
                Dim total As Integer
                ' Total comes from the server, not from counting Items, so it can be larger than
                ' the number of entries returned under the limit.
                If JsonElementExtensions.TryGetProperty(root, "total", total) Then
                    result.Total = total
                End If
                Dim missed As JsonElement
                If root.TryGetProperty("missed", missed) AndAlso missed.ValueKind = JsonValueKind.Array Then
                    For Each item In missed.EnumerateArray()
                        Dim m As New MissedCallEntry()
                        Dim s As String = Nothing
                        ' Each field is set only when present with the right type, so a missing
                        ' key leaves that property at its default.
                        If JsonElementExtensions.TryGetProperty(item, "number", s) Then m.Number = s
                        If JsonElementExtensions.TryGetProperty(item, "name", s) Then m.CallerName = s
                        Dim w As Integer
                        If JsonElementExtensions.TryGetProperty(item, "wait", w) Then m.WaitSeconds = w
                        If JsonElementExtensions.TryGetProperty(item, "time", s) Then m.TimeLabel = s
                        ' An entry is added even if none of its fields were found.
                        result.Items.Add(m)
                    Next
                End If
            End Using
        Catch ex As Exception
        End Try
        ' Because the Catch is empty, a parse error midway returns whatever entries were already
        ' added.
        Return result
    End Function

    ' ======================= OBZVON =======================

    Public Async Function GetOutboundCampaignsAsync() As Task(Of List(Of OutboundCampaign))
        Dim result As New List(Of OutboundCampaign)()
        Try
            If Not IsLoggedIn Then Return result
            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/obzvon/campaigns/")
            Dim json = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then Return result
            Using doc = JsonDocument.Parse(json)
                Dim campaigns As JsonElement
                If doc.RootElement.TryGetProperty("campaigns", campaigns) AndAlso campaigns.ValueKind = JsonValueKind.Array Then
                    For Each item In campaigns.EnumerateArray()
                        ' Items that ParseOutboundCampaign rejects come back as Nothing and are
                        ' left out of the list.
                        Dim c = ParseOutboundCampaign(item)
                        If c IsNot Nothing Then result.Add(c)
                    Next
                End If
            End Using
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Async Function GetOutboundCampaignConfigAsync(campaignId As Integer) As Task(Of OutboundCampaignConfig)
        Dim result As New OutboundCampaignConfig()
        Try
            ' An id of zero or less returns the empty config without making any request.
            If Not IsLoggedIn OrElse campaignId <= 0 Then Return result
            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/obzvon/campaigns/{campaignId}/config/")
            Dim json = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then Return result
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim campaignEl As JsonElement
                ' If "campaign" is missing, Campaign keeps its default. The dispositions, tags and
                ' fields are still read independently.
                If root.TryGetProperty("campaign", campaignEl) Then
                    result.Campaign = ParseOutboundCampaign(campaignEl)
                End If
                Dim dispositions As JsonElement
                If root.TryGetProperty("dispositions", dispositions) AndAlso dispositions.ValueKind = JsonValueKind.Array Then
                    For Each d In dispositions.EnumerateArray()
                        Dim item = ParseOutboundDisposition(d)
                        If item IsNot Nothing Then result.Dispositions.Add(item)
                    Next
                End If
                Dim tags As JsonElement
                If root.TryGetProperty("tags", tags) AndAlso tags.ValueKind = JsonValueKind.Array Then
                    For Each t In tags.EnumerateArray()
                        Dim item = ParseOutboundTag(t)
                        If item IsNot Nothing Then result.Tags.Add(item)
                    Next
                End If
                Dim fields As JsonElement
                If root.TryGetProperty("fields", fields) AndAlso fields.ValueKind = JsonValueKind.Array Then
                    For Each f In fields.EnumerateArray()
                        Dim item = ParseOutboundField(f)
                        If item IsNot Nothing Then result.Fields.Add(item)
                    Next
                End If
            End Using
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Async Function GetOutboundNextContactAsync(campaignId As Integer) As Task(Of OutboundNextContactResult)
        ' IsEmpty separates "the queue has no contacts" from a real failure. Both cases leave
        ' Success False.
        Dim result As New OutboundNextContactResult() With {.Success = False, .IsEmpty = False, .Message = ""}
        Try
            ' This message is used both when the user is logged out and when the id is not
            ' positive.
            If Not IsLoggedIn OrElse campaignId <= 0 Then
                result.Message = "Not logged in."
                Return result
            End If
            ' The request is a POST with an empty JSON object as its body.
            Dim content = New StringContent("{}", Encoding.UTF8, "application/json")
            Dim response = Await _httpClient.PostAsync($"{_baseUrl}/api/obzvon/campaigns/{campaignId}/next_contact/", content)
            Dim json = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then
                ' On a non-success status, the message comes from ExtractApiMessage applied to the
                ' raw body.
                result.Message = ExtractApiMessage(json)
                Return result
            End If
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim status As String = Nothing
                JsonElementExtensions.TryGetProperty(root, "status", status)
                ' Status "empty" (any letter case) ends the call with IsEmpty True and a fixed
                ' message, and no contact is parsed.
                If String.Equals(status, "empty", StringComparison.OrdinalIgnoreCase) Then
                    result.IsEmpty = True
                    result.Success = False
                    result.Message = "Нет контактов"
                    Return result
                End If
                Dim contactEl As JsonElement
                If root.TryGetProperty("contact", contactEl) Then
                    result.Contact = ParseOutboundContact(contactEl)
                End If
                Dim values As JsonElement
                ' Field values are attached only after a contact was parsed, because they are
                ' added to that contact's FieldValues.
                If result.Contact IsNot Nothing AndAlso root.TryGetProperty("field_values", values) AndAlso values.ValueKind = JsonValueKind.Array Then
                    For Each v In values.EnumerateArray()
                        Dim fv = ParseOutboundFieldValue(v)
                        If fv IsNot Nothing Then result.Contact.FieldValues.Add(fv)
                    Next
                End If
                ' Success depends only on whether a contact was parsed. Any status other than
                ' "empty" is not checked.
                result.Success = result.Contact IsNot Nothing
            End Using
        Catch ex As Exception
            ' Unlike the other methods, this one passes the exception text to the caller through
            ' Message.
            result.Message = $"Connection error: {ex.Message}"
        End Try
        Return result
    End Function

End Class
