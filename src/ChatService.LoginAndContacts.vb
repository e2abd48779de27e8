' Signs a user in against the chat server's REST API and fetches the app-update info, the chat
' contacts and the phonebook entries, all as JSON. LoginAsync reads the JSON reply from the login
' call and, only when it holds a session token, fills the shared fields and puts a "sessionid"
' cookie on the shared HttpClient. The other three calls first check IsLoggedIn and then use that
' same client, so the cookie goes with them. Each method turns its failures into a result object
' or an empty list and does not throw to the caller.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports OmniPhone.Chat

Partial Public Class ChatService
    Implements IDisposable

    ''' <summary>
    ''' Every path returns a LoginResponse. Success depends on the HTTP status, then an explicit
    ''' "error" status, then whether a token was found.
    ''' </summary>
    Public Async Function LoginAsync(username As String, password As String) As Task(Of LoginResponse)
        Try
            Dim payload = JsonSerializer.Serialize(New With {
                .username = username,
                .password = password
            })
            Dim content = New StringContent(payload, Encoding.UTF8, "application/json")
            Dim response = Await _httpClient.PostAsync($"{_baseUrl}/api/login/", content)
            Dim responseText = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Using document = JsonDocument.Parse(responseText)
                    Dim root = document.RootElement

                    Dim statusValue As String = Nothing
                    ' A 2xx reply can still report failure through "status": "error". Its
                    ' "message" is used, or "Login failed." when the message is missing or blank.
                    If root.TryGetProperty("status", statusValue) AndAlso String.Equals(statusValue, "error", StringComparison.OrdinalIgnoreCase) Then
                        Dim loginMessage As String = Nothing
                        root.TryGetProperty("message", loginMessage)
                        Return New LoginResponse With {
                            .Success = False,
                            .ErrorMessage = If(String.IsNullOrWhiteSpace(loginMessage), "Login failed.", loginMessage)
                        }
                    End If

                    Dim result = New LoginResponse With {.Success = True}
                    ' AndAlso short-circuits, so each key is read only when the one before it is
                    ' absent. The order is token, then sessionid, then session_id. For example,
                    ' {"sessionid":"abc"} gives Token "abc".
                    If Not root.TryGetProperty("token", result.Token) AndAlso Not root.TryGetProperty("sessionid", result.Token) Then
                        root.TryGetProperty("session_id", result.Token)
                    End If

                    ' The same fallback order applies to the user id: operator_id, then user_id,
                    ' then id.
                    If Not root.TryGetProperty("operator_id", result.UserId) AndAlso Not root.TryGetProperty("user_id", result.UserId) Then
                        root.TryGetProperty("id", result.UserId)
                    End If

                    root.TryGetProperty("username", result.Username)

                    If Not root.TryGetProperty("full_name", result.DisplayName) AndAlso Not root.TryGetProperty("display_name", result.DisplayName) Then
                        root.TryGetProperty("name", result.DisplayName)
                    End If

                    root.TryGetProperty("role", result.Role)

                    ' SipConfig is created even when the server sends no SIP data, so callers
                    ' always get a non-null object.
                    result.SipConfig = New SipConfig()
                    Dim sipElement As JsonElement
                    ' A nested "sip_config" object is used first. When it is absent or null, flat
                    ' sip_* keys at the root are read instead. Null values are skipped and leave
                    ' the field untouched. ToString also turns numbers into text, so
                    ' {"username":1001} gives "1001".
                    If root.TryGetProperty("sip_config", sipElement) AndAlso sipElement.ValueKind <> JsonValueKind.Null Then
                        Dim sipValue As JsonElement
                        If sipElement.TryGetProperty("username", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Username = sipValue.ToString()
                        End If
                        If sipElement.TryGetProperty("password", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Password = sipValue.ToString()
                        End If
                        If sipElement.TryGetProperty("domain", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Domain = sipValue.ToString()
                        End If
                        If sipElement.TryGetProperty("server", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Server = sipValue.ToString()
                        End If
                    Else
                        Dim sipValue As JsonElement
                        If root.TryGetProperty("sip_username", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Username = sipValue.ToString()
                        End If
                        If root.TryGetProperty("sip_password", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Password = sipValue.ToString()
                        End If
                        If root.TryGetProperty("sip_domain", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Domain = sipValue.ToString()
                        End If
                        If root.TryGetProperty("sip_server", sipValue) AndAlso sipValue.ValueKind <> JsonValueKind.Null Then
                            result.SipConfig.Server = sipValue.ToString()
                        End If
                    End If

                    Dim uploadUrlValue As String = Nothing
                    If root.TryGetProperty("recording_upload_url", uploadUrlValue) Then
                        result.RecordingUploadUrl = uploadUrlValue
                    End If

                    Dim recordingModeValue As String = Nothing
                    If root.TryGetProperty("recording_mode", recordingModeValue) Then
                        result.RecordingMode = recordingModeValue
                    End If

                    ' The token alone decides whether the session is kept. The shared fields are
                    ' written only here, so a reply without a token leaves the earlier session
                    ' state as it was.
                    If Not String.IsNullOrEmpty(result.Token) Then
                        _sessionToken = result.Token
                        _currentUserId = result.UserId
                        ' Falls back to the name the caller typed when the server sends no
                        ' username.
                        _currentUsername = If(Not String.IsNullOrEmpty(result.Username), result.Username, username)
                        _currentRole = If(result.Role, "")
                        _recordingUploadUrl = If(result.RecordingUploadUrl, "")
                        _recordingMode = If(result.RecordingMode, "")
                        ' The old Cookie header is removed before the new one is added. Without
                        ' this, repeated logins would stack several Cookie values on the shared
                        ' client.
                        _httpClient.DefaultRequestHeaders.Remove("Cookie")
                        _httpClient.DefaultRequestHeaders.Add("Cookie", $"sessionid={_sessionToken}")
                    Else
                        ' A 2xx reply with no token still counts as a failed login, and the reason
                        ' is filled in only if none is set.
                        result.Success = False
                        If String.IsNullOrWhiteSpace(result.ErrorMessage) Then
                            result.ErrorMessage = "Login failed: missing session token."
                        End If
                    End If

                    Return result
                End Using
            End If
            ' For non-2xx replies, both the status code and the raw body go into the message.
            Return New LoginResponse With {
                .Success = False,
                .ErrorMessage = $"Login failed: {response.StatusCode} - {responseText}"
            }
        Catch ex As Exception
            ' Any exception ends up here, including a JSON parse error on a 2xx reply. Such an
            ' error is also reported as a "Connection error".
            Return New LoginResponse With {
                .Success = False,
                .ErrorMessage = $"Connection error: {ex.Message}"
            }
        End Try
    End Function

    Public Async Function GetAppUpdateInfoAsync() As Task(Of AppUpdateInfo)
        ' Success starts as False, so each early return and the catch block report failure with
        ' only ErrorMessage set.
        Dim result As New AppUpdateInfo With {
            .Success = False
        }

        Try
            If Not IsLoggedIn Then
                result.ErrorMessage = "Not logged in"
                Return result
            End If

            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/app_update/")
            Dim responseText = Await response.Content.ReadAsStringAsync()

            ' Only the status code is reported here; the body that was read is not used.
            If Not response.IsSuccessStatusCode Then
                result.ErrorMessage = $"Update check failed: {response.StatusCode}"
                Return result
            End If

            Using document = JsonDocument.Parse(responseText)
                Dim root = document.RootElement

                Dim statusValue As String = Nothing
                ' Only a status of "ok", in any letter case, marks success. Other statuses, or no
                ' status at all, give "Invalid update response", and the version fields stay
                ' unset.
                If root.TryGetProperty("status", statusValue) AndAlso String.Equals(statusValue, "ok", StringComparison.OrdinalIgnoreCase) Then
                    result.Success = True
                    root.TryGetProperty("latest_version", result.LatestVersion)
                    root.TryGetProperty("minimum_version", result.MinimumVersion)
                    root.TryGetProperty("download_url", result.DownloadUrl)
                    root.TryGetProperty("release_notes", result.ReleaseNotes)
                    root.TryGetProperty("update_enabled", result.UpdateEnabled)
                Else
                    result.ErrorMessage = "Invalid update response"
                End If
            End Using
        Catch ex As Exception
            result.ErrorMessage = $"Update check error: {ex.Message}"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns an empty list when not logged in, on a non-2xx reply and when the JSON shape is not
    ''' recognised.
    ''' </summary>
    Public Async Function GetContactsAsync() As Task(Of List(Of ChatContact))
        Dim contacts As New List(Of ChatContact)()
        If Not IsLoggedIn Then Return contacts
        Try
            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/contacts/")
            Dim responseText = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Using document = JsonDocument.Parse(responseText)
                    Dim root = document.RootElement
                    Dim contactArray As JsonElement
                    ' Three shapes are accepted: a bare array, an object with "contacts", or an
                    ' object with "results". They are tried in that order.
                    If root.ValueKind = JsonValueKind.Array Then
                        contactArray = root
                    ElseIf Not root.TryGetProperty("contacts", contactArray) Then
                        If Not root.TryGetProperty("results", contactArray) Then
                            Return contacts
                        End If
                    End If
                    For Each contactElement In contactArray.EnumerateArray()
                        Dim contact = ParseContact(contactElement)
                        ' Elements that ParseContact rejects with Nothing are dropped, and the
                        ' rest are kept.
                        If contact IsNot Nothing Then
                            contacts.Add(contact)
                        End If
                    Next
                End Using
            End If
        Catch ex As Exception
        End Try
        ' Errors are swallowed. If one is thrown partway through the loop, the contacts added
        ' before it are still returned. A "contacts" value that is not an array makes
        ' EnumerateArray throw, so the result is an empty list.
        Return contacts
    End Function

    ''' <summary>
    ''' Follows GetContactsAsync step for step against /api/phonebook/: the same three accepted
    ''' shapes and the same silent error handling. Items are parsed with ParsePhonebookContact.
    ''' </summary>
    Public Async Function GetPhonebookContactsAsync() As Task(Of List(Of PhonebookContact))
        Dim contacts As New List(Of PhonebookContact)()
        If Not IsLoggedIn Then Return contacts
        Try
            Dim response = Await _httpClient.GetAsync($"{_baseUrl}/api/phonebook/")
            Dim responseText = Await response.Content.ReadAsStringAsync()
            If response.IsSuccessStatusCode Then
                Using document = JsonDocument.Parse(responseText)
                    Dim root = document.RootElement
                    Dim contactArray As JsonElement
                    If root.ValueKind = JsonValueKind.Array Then
                        contactArray = root
                    ElseIf Not root.TryGetProperty("contacts", contactArray) Then
                        If Not root.TryGetProperty("results", contactArray) Then
                            Return contacts
                        End If
                    End If
                    For Each contactElement In contactArray.EnumerateArray()
                        Dim contact = ParsePhonebookContact(contactElement)
                        If contact IsNot Nothing Then
                            contacts.Add(contact)
                        End If
                    Next
                End Using
            End If
        Catch ex As Exception
        End Try
        ' A partial list is returned if an exception interrupts the loop.
        Return contacts
    End Function

End Class
