' Adds phonebook create, update and delete calls and chat-history and announcement fetches to
' ChatService, all sent through the shared _httpClient against _baseUrl. Each method checks
' IsLoggedIn first and returns without a request when it is false. The phonebook calls never
' throw. They report through a PhonebookSaveResult whose Message is taken from ExtractApiMessage
' on the body, then from the status code, then from an exception's text. The two fetchers return
' an empty or partial list on any failure. ParsePhonebookContact, ParseMessage and
' ParseAnnouncement turn each JSON element into an object.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.NetworkInformation
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports FlacBox
Imports Microsoft.Extensions.Logging
Imports NAudio.Wave
Imports OmniPhone.Calls
Imports OmniPhone.Chat
Imports SIPSorcery.Media
Imports SIPSorcery.Net
Imports SIPSorcery.SIP
Imports SIPSorcery.SIP.App
Imports SIPSorceryMedia.Abstractions
Imports SIPSorceryMedia.Windows
Imports Svg

Partial Public Class ChatService

    ''' <summary>
    ''' Create a new phonebook contact.
    ''' Sends POST /api/phonebook/ with JSON body and returns the created contact.
    ''' </summary>
    Public Async Function CreatePhonebookContactAsync(contact As PhonebookContact) As Task(Of PhonebookSaveResult)
        ' The result starts as a failure with an empty message, so every early return reports
        ' Success False; only a 2xx response sets it True.
        Dim result As New PhonebookSaveResult With {.Success = False, .Message = ""}
        Try
            If Not IsLoggedIn Then
                result.Message = "Not logged in."
                Return result
            End If

            If contact Is Nothing Then
                result.Message = "Invalid contact."
                Return result
            End If

            ' Null fields become empty strings before trimming, so the JSON body always carries
            ' four strings; a Name of " Ann " is sent as "Ann".
            Dim name As String = If(contact.Name, "").Trim()
            Dim mobile As String = If(contact.Mobile, "").Trim()
            ' Default JsonSerializer settings use these property names as the JSON keys, so the
            ' Internal field travels as internal_num.
            Dim bodyObj = New With {
                        .name = name,
                        .mobile = mobile,
                        .work = If(contact.Work, "").Trim(),
                        .internal_num = If(contact.Internal, "").Trim()
                    }
            Dim jsonBody As String = JsonSerializer.Serialize(bodyObj)
            Dim content As New StringContent(jsonBody, System.Text.Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = Await _httpClient.PostAsync($"{_baseUrl}/api/phonebook/", content)
            Dim responseBody As String = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                result.Success = True
                ' Success is already True at this point, so if the body is not valid JSON the
                ' exception reaches the catch, which fills Message while Success stays True.
                Using doc As JsonDocument = JsonDocument.Parse(responseBody)
                    Dim root As JsonElement = doc.RootElement
                    Dim contactElement As JsonElement
                    ' TryGetProperty needs an object root; an array root throws and is handled by
                    ' the catch. A missing "contact" key leaves Contact unset while the call still
                    ' counts as successful.
                    If root.TryGetProperty("contact", contactElement) Then
                        result.Contact = ParsePhonebookContact(contactElement)
                    End If
                End Using
            Else
                ' The server's own message is preferred. The status-code text is used only when
                ' none can be extracted, for example "Create contact failed: BadRequest".
                result.Message = ExtractApiMessage(responseBody)
                If String.IsNullOrWhiteSpace(result.Message) Then
                    result.Message = $"Create contact failed: {response.StatusCode}"
                End If
            End If
        Catch ex As Exception
            ' Network failures, timeouts and JSON errors all end here, so callers only ever see a
            ' result and never an exception.
            result.Message = $"Create contact error: {ex.Message}"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Update an existing phonebook contact.
    ''' Sends PUT /api/phonebook/{id}/ with JSON body and returns the updated contact.
    ''' </summary>
    Public Async Function UpdatePhonebookContactAsync(contact As PhonebookContact) As Task(Of PhonebookSaveResult)
        Dim result As New PhonebookSaveResult With {.Success = False, .Message = ""}
        Try
            If Not IsLoggedIn Then
                result.Message = "Not logged in."
                Return result
            End If

            ' An Id of zero or below is rejected before any request, because the Id forms part of
            ' the URL path.
            If contact Is Nothing OrElse contact.Id <= 0 Then
                result.Message = "Invalid contact."
                Return result
            End If

            Dim name As String = If(contact.Name, "").Trim()
            Dim mobile As String = If(contact.Mobile, "").Trim()
            Dim bodyObj = New With {
                        .name = name,
                        .mobile = mobile,
                        .work = If(contact.Work, "").Trim(),
                        .internal_num = If(contact.Internal, "").Trim()
                    }
            Dim jsonBody As String = JsonSerializer.Serialize(bodyObj)
            Dim content As New StringContent(jsonBody, System.Text.Encoding.UTF8, "application/json")
            ' The Id is placed in the path with a trailing slash, so Id 42 targets
            ' {_baseUrl}/api/phonebook/42/.
            Dim request As New HttpRequestMessage(HttpMethod.Put, $"{_baseUrl}/api/phonebook/{contact.Id}/") With {.Content = content}
            Dim response As HttpResponseMessage = Await _httpClient.SendAsync(request)
            Dim responseBody As String = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                result.Success = True
                Using doc As JsonDocument = JsonDocument.Parse(responseBody)
                    Dim root As JsonElement = doc.RootElement
                    Dim contactElement As JsonElement
                    If root.TryGetProperty("contact", contactElement) Then
                        ' This parses the returned contact the same way the create call does, so
                        ' callers can replace their local copy with the server's version.
                        result.Contact = ParsePhonebookContact(contactElement)
                    End If
                End Using
            Else
                result.Message = ExtractApiMessage(responseBody)
                If String.IsNullOrWhiteSpace(result.Message) Then
                    result.Message = $"Update contact failed: {response.StatusCode}"
                End If
            End If
        Catch ex As Exception
            result.Message = $"Update contact error: {ex.Message}"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Delete an existing phonebook contact.
    ''' Sends DELETE /api/phonebook/{id}/ and returns Success on a successful status code.
    ''' </summary>
    Public Async Function DeletePhonebookContactAsync(contactId As Integer) As Task(Of PhonebookSaveResult)
        Dim result As New PhonebookSaveResult With {.Success = False, .Message = ""}
        Try
            If Not IsLoggedIn Then
                result.Message = "Not logged in."
                Return result
            End If

            ' The same positive-id rule as the update call applies, and no request is sent for an
            ' invalid id.
            If contactId <= 0 Then
                result.Message = "Invalid contact."
                Return result
            End If

            Dim request As New HttpRequestMessage(HttpMethod.Delete, $"{_baseUrl}/api/phonebook/{contactId}/")
            Dim response As HttpResponseMessage = Await _httpClient.SendAsync(request)
            ' The body is read on success too, but it is used only to build the error message on
            ' failure.
            Dim responseBody As String = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                ' A successful delete returns no Contact, only Success True with an empty Message.
                result.Success = True
            Else
                result.Message = ExtractApiMessage(responseBody)
                If String.IsNullOrWhiteSpace(result.Message) Then
                    result.Message = $"Delete contact failed: {response.StatusCode}"
                End If
            End If
        Catch ex As Exception
            result.Message = $"Delete contact error: {ex.Message}"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Get chat history from the server.
    ''' Server endpoint: GET /api/chat/history/?partner_id={uid}
    ''' If recipientId is not provided, partner_id 0 is sent.
    ''' </summary>
    Public Async Function GetChatHistoryAsync(Optional recipientId As Integer? = Nothing) As Task(Of List(Of ChatMessage))
        Dim list As New List(Of ChatMessage)
        Try
            If Not IsLoggedIn Then Return list
            ' When no recipient is given, partner_id 0 is sent, giving
            ' {_baseUrl}/api/chat/history/?partner_id=0.
            Dim partnerId As Integer = If(recipientId, 0)
            Dim url As String = $"{_baseUrl}/api/chat/history/?partner_id={partnerId}"
            Dim response As HttpResponseMessage = Await _httpClient.GetAsync(url)
            Dim responseBody As String = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Using doc As JsonDocument = JsonDocument.Parse(responseBody)
                    Dim root As JsonElement = doc.RootElement
                    Dim items As JsonElement
                    ' Three response shapes are accepted: a bare array, or an object holding the
                    ' array under "messages", or failing that under "results". Any other object
                    ' returns the empty list.
                    If root.ValueKind = JsonValueKind.Array Then
                        items = root
                    ElseIf root.TryGetProperty("messages", items) OrElse root.TryGetProperty("results", items) Then
                    Else
                        Return list
                    End If
                    ' EnumerateArray throws if the chosen element is not an array. If ParseMessage
                    ' throws partway through, the catch returns the messages already added.
                    For Each item As JsonElement In items.EnumerateArray()
                        Dim msg As ChatMessage = ParseMessage(item)
                        ' Elements that ParseMessage returns as Nothing are dropped, so the list
                        ' may be shorter than the server's array.
                        If msg IsNot Nothing Then
                            list.Add(msg)
                        End If
                    Next
                End Using
            End If
        Catch ex As Exception
        End Try
        ' Not being logged in, a non-success status, an unexpected shape and an exception all
        ' produce an empty list here, so callers cannot tell an error from an empty history.
        Return list
    End Function

    ''' <summary>
    ''' Get announcements from the server.
    ''' Server endpoint: GET /api/announcements/
    ''' </summary>
    Public Async Function GetAnnouncementsAsync() As Task(Of List(Of Chat.Announcement))
        Dim list As New List(Of Chat.Announcement)
        Try
            If Not IsLoggedIn Then Return list
            Dim url As String = $"{_baseUrl}/api/announcements/"
            Dim response As HttpResponseMessage = Await _httpClient.GetAsync(url)
            Dim responseBody As String = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Using doc As JsonDocument = JsonDocument.Parse(responseBody)
                    Dim root As JsonElement = doc.RootElement
                    Dim items As JsonElement
                    ' This follows the same shape rules as the history call, but the wrapped array
                    ' is looked up under "announcements" before "results".
                    If root.ValueKind = JsonValueKind.Array Then
                        items = root
                    ElseIf root.TryGetProperty("announcements", items) OrElse root.TryGetProperty("results", items) Then
                    Else
                        Return list
                    End If
                    For Each item As JsonElement In items.EnumerateArray()
                        ' Items that ParseAnnouncement returns as Nothing are skipped, and a
                        ' throwing item ends the loop with the announcements gathered so far.
                        Dim ann As Chat.Announcement = ParseAnnouncement(item)
                        If ann IsNot Nothing Then
                            list.Add(ann)
                        End If
                    Next
                End Using
            End If
        Catch ex As Exception
        End Try
        ' As with the history call, failure and an empty result both return an empty list, and no
        ' error is reported.
        Return list
    End Function


End Class
