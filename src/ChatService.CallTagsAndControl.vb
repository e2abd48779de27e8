' Sends JSON requests to the chat server for announcements, call tags, call control and call
' rejection, using the `_httpClient` and `_baseUrl` shared across the partial `ChatService` class.
' Each method first checks `IsLoggedIn` and, when not logged in, returns a failure value without
' sending anything. The Boolean methods report only whether the HTTP status was a success and turn
' any exception into False. `GetCallTagsAsync` falls back to an empty, non-forced result.
' `SaveCallTagAsync` returns a result whose message explains the failure.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

Partial Public Class ChatService
    Implements IDisposable

    Public Async Function CreateAnnouncementAsync(title As String, body As String, importance As String) As Task(Of Boolean)
        Try
            If Not IsLoggedIn Then Return False
            ' A blank title or body is refused locally, so no request is made for it.
            If String.IsNullOrWhiteSpace(title) OrElse String.IsNullOrWhiteSpace(body) Then Return False

            ' A blank importance is replaced by "normal", so an importance of "  " is sent as
            ' "normal".
            Dim requestBody = JsonSerializer.Serialize(
                New With {
                    .title = title,
                    .body = body,
                    .importance = If(String.IsNullOrWhiteSpace(importance), "normal", importance)
                }
            )

            Dim content = New StringContent(requestBody, Encoding.UTF8, "application/json")
            Dim response = Await _httpClient.PostAsync($"{_baseUrl}/api/announcements/create/", content)
            Return response.IsSuccessStatusCode
        Catch ex As Exception
            ' Network and serialization errors are swallowed, so callers see only False and not
            ' the cause.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches available call tags from the server.
    ''' </summary>
    Public Async Function GetCallTagsAsync() As Task(Of CallTagsResponse)
        ' These defaults are returned unchanged when not logged in, on a non-success status, or on
        ' an exception before any tag is parsed, so callers never receive a null Tags list.
        Dim result As New CallTagsResponse With {
            .Tags = New List(Of CallTag),
            .ForceTagging = False
        }
        Try
            If Not IsLoggedIn Then Return result
            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/tags/")
            Dim body = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Using doc = JsonDocument.Parse(body)
                    Dim root = doc.RootElement
                    Dim forceTaggingFlag As JsonElement
                    If root.TryGetProperty("force_tagging", forceTaggingFlag) Then
                        ' Only a JSON true sets the flag; false, null or the string "true" all
                        ' leave it False.
                        result.ForceTagging = (forceTaggingFlag.ValueKind = JsonValueKind.True)
                    End If
                    Dim tagsElement As JsonElement
                    If root.TryGetProperty("tags", tagsElement) Then
                        ' `EnumerateArray` throws if "tags" is not an array, and the empty Catch
                        ' then returns the result with whatever tags were already added.
                        For Each item In tagsElement.EnumerateArray()
                            Dim tag = ParseCallTag(item)
                            ' Entries for which `ParseCallTag` returns Nothing are skipped, so the
                            ' list holds only parsed tags.
                            If tag IsNot Nothing Then
                                result.Tags.Add(tag)
                            End If
                        Next
                    End If
                End Using
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Saves the selected tag (and optional comment) for a call. Reports failures.
    ''' </summary>
    Public Async Function SaveCallTagAsync(tagId As Integer, callId As String, Optional comment As String = Nothing) As Task(Of SaveTagResult)
        Dim result As New SaveTagResult With {.Success = False, .Message = ""}
        Try
            If Not IsLoggedIn Then
                result.Message = "Not logged in."
                Return result
            End If

            ' Tag ids of zero or below are refused before any request is made.
            If tagId <= 0 Then
                result.Message = "Invalid tag."
                Return result
            End If

            ' A missing call id is sent as "unknown" instead of being refused.
            If String.IsNullOrWhiteSpace(callId) Then callId = "unknown"
            Dim commentText As String = If(comment, "")
            commentText = commentText.Trim()
            ' The comment is trimmed first and then capped, so a 250-character comment sends only
            ' its first 200 characters.
            If commentText.Length > 200 Then commentText = commentText.Substring(0, 200)

            Dim requestBody = JsonSerializer.Serialize(
                New With {
                    .tag_id = tagId,
                    .call_id = callId,
                    .comment = commentText
                }
            )
            Dim content = New StringContent(requestBody, Encoding.UTF8, "application/json")
            Dim response = Await _httpClient.PostAsync($"{_baseUrl}/api/save_tag/", content)
            Dim body = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                result.Success = True
            Else
                ' The server's own message is preferred; if it is blank, the status code is used
                ' instead, giving for example "Save tag failed: BadRequest".
                result.Message = ExtractApiMessage(body)
                If String.IsNullOrWhiteSpace(result.Message) Then
                    result.Message = $"Save tag failed: {response.StatusCode}"
                End If
            End If
        Catch ex As Exception
            ' Success stays False here, and the exception text is passed back in the message.
            result.Message = $"Connection error: {ex.Message}"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends a call control action to the server.
    ''' </summary>
    Public Async Function SendCallControlAsync(action As String, targetId As String) As Task(Of Boolean)
        Try
            If Not IsLoggedIn Then Return False
            ' Only the action is checked; targetId is sent as given, even when null or blank.
            If String.IsNullOrWhiteSpace(action) Then Return False

            Dim requestBody = JsonSerializer.Serialize(
                New With {
                    .action = action,
                    .target_id = targetId
                }
            )
            Dim content = New StringContent(requestBody, Encoding.UTF8, "application/json")
            Dim response = Await _httpClient.PostAsync($"{_baseUrl}/api/call_control/", content)
            Return response.IsSuccessStatusCode
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rejects an incoming call by posting to API.
    ''' </summary>
    Public Async Function SendCallRejectAsync(callId As String, caller As String) As Task(Of Boolean)
        Try
            ' callId and caller are not validated and are posted exactly as passed.
            If Not IsLoggedIn Then Return False

            Dim requestBody = JsonSerializer.Serialize(
                New With {
                    .call_id = callId,
                    .caller = caller
                }
            )
            Dim content = New StringContent(requestBody, Encoding.UTF8, "application/json")
            Dim response = Await _httpClient.PostAsync($"{_baseUrl}/api/call_reject/", content)
            Return response.IsSuccessStatusCode
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
