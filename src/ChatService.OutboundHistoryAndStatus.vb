' Sends two outbound-campaign requests through the shared _httpClient and _baseUrl: one reads a
' contact's attempt history, the other posts a new campaign status. Both skip the request when not
' logged in or when an ID is not positive. Both parse the reply with JsonDocument and hand
' elements to ParseOutboundAttempt or ParseOutboundCampaign. Every exception is swallowed, so
' callers get an empty list or Nothing instead of an error.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

Partial Public Class ChatService
    Implements IDisposable

    ''' <summary>
    ''' Получает историю попыток обзвона для контакта
    ''' </summary>
    Public Async Function GetOutboundAttemptHistoryAsync(campaignId As Integer, contactId As Integer) As Task(Of List(Of OutboundAttemptHistory))
        ' The list is created before any check, so every exit returns a non-null list, including
        ' the guard, a non-success status and an exception.
        Dim attempts As New List(Of OutboundAttemptHistory)()

        If Not IsLoggedIn OrElse campaignId <= 0 OrElse contactId <= 0 Then Return attempts

        Try
            ' Both IDs go straight into the URL; campaign 5 and contact 12 give
            ' .../campaigns/5/attempts/?contact_id=12.
            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/obzvon/campaigns/{campaignId}/attempts/?contact_id={contactId}")
            Dim jsonString = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                Using doc = JsonDocument.Parse(jsonString)
                    Dim root = doc.RootElement

                    Dim attemptsElement As JsonElement
                    ' A reply with no "attempts" key, or one that is not an array, gives an empty
                    ' list, the same as a failure.
                    If root.TryGetProperty("attempts", attemptsElement) AndAlso attemptsElement.ValueKind = JsonValueKind.Array Then
                        For Each attemptElement In attemptsElement.EnumerateArray()
                            Dim attempt = ParseOutboundAttempt(attemptElement)
                            ' Elements the parser rejects as Nothing are dropped, so the result
                            ' can be shorter than the JSON array.
                            If attempt IsNot Nothing Then
                                attempts.Add(attempt)
                            End If
                        Next
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Провал запроса - возвращаем пустой список
        End Try

        Return attempts
    End Function

    ''' <summary>
    ''' Устанавливает статус кампании
    ''' </summary>
    Public Async Function SetOutboundCampaignStatusAsync(campaignId As Integer, status As String) As Task(Of OutboundCampaign)
        If Not IsLoggedIn OrElse campaignId <= 0 Then Return Nothing

        Try
            ' A Nothing status is sent as an empty string, giving the body {"status":""}.
            Dim requestBody = JsonSerializer.Serialize(New With {.status = If(status, "")})
            Dim content = New StringContent(requestBody, Encoding.UTF8, "application/json")

            Dim response = Await _httpClient.PostAsync($"{_baseUrl}/api/obzvon/campaigns/{campaignId}/status/", content)
            Dim jsonString = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                Using doc = JsonDocument.Parse(jsonString)
                    Dim root = doc.RootElement

                    ' Пробуем прочитать кампанию
                    Dim campaignElement As JsonElement
                    ' A successful reply without a "campaign" key falls through to Nothing, so
                    ' callers cannot tell it apart from a failed request. The document is disposed
                    ' as Return leaves the Using block.
                    If root.TryGetProperty("campaign", campaignElement) Then
                        Return ParseOutboundCampaign(campaignElement)
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Провал запроса - возвращаем Nothing
        End Try

        Return Nothing
    End Function

End Class
