' Holds the client-side session of a chat service: the server base URL, session token, user id,
' name, role and recording settings, exposed through read-only properties, plus one HttpClient
' kept for the object's lifetime. Initialize sets the base URL and Logout clears the identity
' fields and the Cookie request header. The private Parse functions turn server JSON elements into
' model objects, trying alternate key names in a fixed order so differently shaped payloads fill
' the same fields, and each returns Nothing instead of throwing when anything fails. ParseMessage
' reads the current user id, so its result depends on the login state when it runs. Dispose
' releases the HttpClient only once.
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Net.Http
Imports System.Text

Partial Public Class ChatService
    Implements IDisposable

    ''' <summary>
    ''' Created once in the constructor and reused for every request; it is released only through
    ''' Dispose.
    ''' </summary>
    Private ReadOnly _httpClient As HttpClient
    ''' <summary>
    ''' Stays empty until Initialize receives a non-blank URL; after that it has no trailing slash
    ''' and always starts with a scheme.
    ''' </summary>
    Private _baseUrl As String = ""
    ''' <summary>
    ''' IsLoggedIn is true only while this is non-empty; Logout resets it to the empty string.
    ''' </summary>
    Private _sessionToken As String = ""
    ''' <summary>
    ''' Zero stands for no signed-in user; ParseMessage compares each sender id against this value.
    ''' </summary>
    Private _currentUserId As Integer = 0
    Private _currentUsername As String = ""
    Private _currentRole As String = ""
    Private _recordingUploadUrl As String = ""
    Private _recordingMode As String = ""
    Private _disposed As Boolean = False

    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            Return Not String.IsNullOrEmpty(_sessionToken)
        End Get
    End Property

    Public ReadOnly Property CurrentUserId As Integer
        Get
            Return _currentUserId
        End Get
    End Property

    Public ReadOnly Property CurrentUsername As String
        Get
            Return _currentUsername
        End Get
    End Property

    Public ReadOnly Property CurrentRole As String
        Get
            Return _currentRole
        End Get
    End Property

    Public ReadOnly Property RecordingUploadUrl As String
        Get
            Return _recordingUploadUrl
        End Get
    End Property

    Public ReadOnly Property RecordingMode As String
        Get
            Return _recordingMode
        End Get
    End Property

    Public ReadOnly Property SessionToken As String
        Get
            Return _sessionToken
        End Get
    End Property

    Public ReadOnly Property BaseUrl As String
        Get
            Return _baseUrl
        End Get
    End Property

    Public Sub New()
        ' The handler comes from AppNetworkFallback, so every request sent on this client goes
        ' through it.
        _httpClient = New HttpClient(AppNetworkFallback.CreateHttpHandler())
        ' The timeout must be set here, before any request is sent, because HttpClient refuses
        ' Timeout changes once it has started sending.
        _httpClient.Timeout = TimeSpan.FromSeconds(AppSettings.HttpTimeoutSeconds)
    End Sub

    Public Sub Initialize(serverUrl As String)
        If Not String.IsNullOrWhiteSpace(serverUrl) Then
            ' Trailing slashes are trimmed so relative paths can be appended with a single "/"
            ' between them.
            _baseUrl = serverUrl.TrimEnd("/"c)

            If Not _baseUrl.StartsWith("http://") AndAlso Not _baseUrl.StartsWith("https://") Then
                _baseUrl = "https://" & _baseUrl
            End If

            Dim serverUri As Uri = Nothing
            If Uri.TryCreate(_baseUrl, UriKind.Absolute, serverUri) AndAlso serverUri.Port = 80 AndAlso Not serverUrl.Contains(":") Then
                _baseUrl = $"https://{serverUri.Host}"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the identity fields, so IsLoggedIn turns false and messages parsed afterwards compare
    ''' their sender against user id 0.
    ''' </summary>
    Public Sub Logout()
        _sessionToken = ""
        _currentUserId = 0
        _currentUsername = ""
        _currentRole = ""
        _recordingUploadUrl = ""
        ' Removing the default Cookie header keeps later requests on the shared client from
        ' sending the old session's cookie; Remove simply returns False when no such header
        ' exists.
        _httpClient.DefaultRequestHeaders.Remove("Cookie")
    End Sub

    ''' <summary>
    ''' Each field tries its preferred key first and falls back to alternate names only when the
    ''' earlier key is not found. Any exception makes the whole contact Nothing, so callers must
    ''' skip null results.
    ''' </summary>
    Private Function ParseContact(item As JsonElement) As Chat.ChatContact
        Try
            Dim contact As New Chat.ChatContact()

            If Not item.TryGetProperty("id", contact.Id) Then
                item.TryGetProperty("user_id", contact.Id)
            End If

            item.TryGetProperty("username", contact.Username)

            If Not item.TryGetProperty("display_name", contact.DisplayName) Then
                If Not item.TryGetProperty("name", contact.DisplayName) Then
                    item.TryGetProperty("full_name", contact.DisplayName)
                End If
            End If

            If Not item.TryGetProperty("extension", contact.Extension) Then
                item.TryGetProperty("ext", contact.Extension)
            End If

            ' Read into a local so that UnreadCount keeps its existing value when the key is
            ' absent.
            Dim unreadCount As Integer = 0
            If item.TryGetProperty("unread_count", unreadCount) Then
                contact.UnreadCount = unreadCount
            End If

            If Not item.TryGetProperty("is_online", contact.IsOnline) Then
                item.TryGetProperty("online", contact.IsOnline)
            End If

            ' A non-blank status overrides any is_online or online flag read above. For example, "
            ' Offline " normalizes to "offline" and sets IsOnline False, while "busy" sets it
            ' True. A blank status is still stored, but it leaves IsOnline as it was.
            Dim statusStr As String = Nothing
            If item.TryGetProperty("status", statusStr) Then
                contact.Status = statusStr
                If Not String.IsNullOrWhiteSpace(statusStr) Then
                    Dim normalizedStatus = statusStr.Trim().ToLowerInvariant()
                    contact.IsOnline = Not (normalizedStatus = "offline" OrElse normalizedStatus = "unavailable")
                End If
            End If

            Dim statusText As String = Nothing
            If item.TryGetProperty("status_text", statusText) Then
                contact.StatusText = statusText
            End If

            Return contact
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ParsePhonebookContact(item As JsonElement) As PhonebookContact
        Try
            Dim contact As New PhonebookContact()

            If Not item.TryGetProperty("id", contact.Id) Then
                item.TryGetProperty("contact_id", contact.Id)
            End If

            If Not item.TryGetProperty("name", contact.Name) Then
                item.TryGetProperty("full_name", contact.Name)
            End If
            item.TryGetProperty("mobile", contact.Mobile)
            item.TryGetProperty("work", contact.Work)
            If Not item.TryGetProperty("internal", contact.Internal) Then
                item.TryGetProperty("internal_num", contact.Internal)
            End If

            Return contact
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sender, recipient and text each fall back through up to three key names. The first key found
    ''' wins, even if a later alias would also be present.
    ''' </summary>
    Private Function ParseMessage(item As JsonElement) As Chat.ChatMessage
        Try
            Dim message As New Chat.ChatMessage()

            item.TryGetProperty("id", message.Id)

            If Not item.TryGetProperty("sender_id", message.SenderId) Then
                If Not item.TryGetProperty("sender", message.SenderId) Then
                    item.TryGetProperty("from_id", message.SenderId)
                End If
            End If

            If Not item.TryGetProperty("sender_name", message.SenderName) Then
                item.TryGetProperty("from_name", message.SenderName)
            End If

            If Not item.TryGetProperty("recipient_id", message.RecipientId) Then
                If Not item.TryGetProperty("recipient", message.RecipientId) Then
                    item.TryGetProperty("to_id", message.RecipientId)
                End If
            End If

            If Not item.TryGetProperty("recipient_name", message.RecipientName) Then
                item.TryGetProperty("to_name", message.RecipientName)
            End If

            If Not item.TryGetProperty("text", message.Text) Then
                If Not item.TryGetProperty("message", message.Text) Then
                    item.TryGetProperty("content", message.Text)
                End If
            End If

            If Not item.TryGetProperty("is_read", message.IsRead) Then
                item.TryGetProperty("read", message.IsRead)
            End If

            Dim timestampStr As String = Nothing
            If Not item.TryGetProperty("timestamp", timestampStr) Then
                If Not item.TryGetProperty("created_at", timestampStr) Then
                    item.TryGetProperty("sent_at", timestampStr)
                End If
            End If

            ' DateTime.TryParse uses the current culture, and on failure it yields
            ' DateTime.MinValue, which is then written back into Timestamp.
            If Not String.IsNullOrEmpty(timestampStr) Then
                DateTime.TryParse(timestampStr, message.Timestamp)
            End If

            ' This depends on _currentUserId at parse time: with no user signed in, the comparison
            ' is against 0, so only messages whose sender id is 0 count as outgoing.
            message.IsOutgoing = (message.SenderId = _currentUserId)

            Return message
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ParseAnnouncement(item As JsonElement) As Chat.Announcement
        Try
            Dim announcement As New Chat.Announcement()

            item.TryGetProperty("id", announcement.Id)
            item.TryGetProperty("title", announcement.Title)

            ' A "body" key fills both Body and Text. A later text, content or message key then
            ' replaces Text only. For example, {"body":"A","text":"B"} gives Body "A" and Text
            ' "B".
            Dim body As String = Nothing
            If item.TryGetProperty("body", body) Then
                announcement.Body = body
                announcement.Text = body
            End If
            If Not item.TryGetProperty("text", announcement.Text) Then
                If Not item.TryGetProperty("content", announcement.Text) Then
                    item.TryGetProperty("message", announcement.Text)
                End If
            End If
            ' When there is no usable body, Body copies the final Text, so {"text":"B"} ends with
            ' both fields set to "B".
            If String.IsNullOrWhiteSpace(announcement.Body) Then announcement.Body = announcement.Text

            item.TryGetProperty("author_id", announcement.AuthorId)

            If Not item.TryGetProperty("author_name", announcement.AuthorName) Then
                item.TryGetProperty("author", announcement.AuthorName)
            End If

            Dim importance As String = Nothing
            If item.TryGetProperty("importance", importance) Then
                announcement.Importance = importance
            End If

            If Not item.TryGetProperty("is_pinned", announcement.IsPinned) Then
                item.TryGetProperty("pinned", announcement.IsPinned)
            End If

            Dim createdAtStr As String = Nothing
            ' created_at takes priority over timestamp. An unparseable date string leaves
            ' CreatedAt as DateTime.MinValue.
            If Not item.TryGetProperty("created_at", createdAtStr) Then
                item.TryGetProperty("timestamp", createdAtStr)
            End If

            If Not String.IsNullOrEmpty(createdAtStr) Then
                DateTime.TryParse(createdAtStr, announcement.CreatedAt)
            End If

            Return announcement
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ParseCallTag(item As JsonElement) As CallTag
        Try
            Dim tag As New CallTag()
            item.TryGetProperty("id", tag.Id)
            item.TryGetProperty("name", tag.Name)

            Dim parentElement As JsonElement
            ' A missing parent_id leaves ParentId at its default.
            If item.TryGetProperty("parent_id", parentElement) Then
                ' Supports both nullable number and stringified values.
                If parentElement.ValueKind = JsonValueKind.Null Then
                    tag.ParentId = Nothing
                ElseIf parentElement.ValueKind = JsonValueKind.Number Then
                    ' GetInt32 throws for a fractional or out-of-range number such as 1.5, and the
                    ' Catch below then discards the whole tag, not just the parent.
                    tag.ParentId = parentElement.GetInt32()
                ElseIf parentElement.ValueKind = JsonValueKind.String Then
                    Dim parsedParent As Integer
                    ' A non-numeric string such as "root" fails TryParse and leaves ParentId
                    ' unchanged, with no error.
                    If Integer.TryParse(parentElement.GetString(), parsedParent) Then
                        tag.ParentId = parsedParent
                    End If
                End If
            End If

            Return tag
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the top-level "message" string from a JSON response. Any parse failure, including
    ''' null input, falls through to the empty string, so callers get "" rather than an exception.
    ''' </summary>
    Private Function ExtractApiMessage(responseText As String) As String
        Try
            ' The Using block releases the document's pooled buffers, and the string read from it
            ' stays valid after disposal.
            Using document As JsonDocument = JsonDocument.Parse(responseText)
                Dim root As JsonElement = document.RootElement
                Dim message As String = Nothing
                If root.TryGetProperty("message", message) Then
                    Return message
                End If
            End Using
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The _disposed flag makes repeated calls harmless. The client is released only when disposing
    ''' is True, meaning Dispose was called from code rather than from finalization.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _httpClient?.Dispose()
            End If
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Stops the runtime from running a finalizer for this object, since the managed client has
        ' already been released.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The str and num locals are reused for every key, but each field is assigned only inside its
    ''' own successful branch, so no stale value leaks into another field.
    ''' </summary>
    Private Function ParseOutboundCampaign(element As JsonElement) As OutboundCampaign
        Try
            Dim campaign As New OutboundCampaign()
            Dim str As String = Nothing
            Dim num As Integer

            If element.TryGetProperty("id", num) Then campaign.Id = num
            If element.TryGetProperty("name", str) Then campaign.Name = str
            If element.TryGetProperty("status", str) Then campaign.Status = str

            ' Mode can be in multiple fields
            If element.TryGetProperty("mode", str) Then campaign.Mode = str
            ' This runs after the "mode" check, so when both keys are present dialing_mode wins.
            If element.TryGetProperty("dialing_mode", str) Then campaign.Mode = str

            ' Retry settings
            If element.TryGetProperty("max_attempts", num) Then campaign.MaxAttempts = num
            ' The retry delays and the call window values are kept as the raw strings the server
            ' sends; nothing here parses them.
            If element.TryGetProperty("retry_delays", str) Then campaign.RetryDelays = str

            ' Work schedule
            If element.TryGetProperty("call_window_start", str) Then campaign.CallWindowStart = str
            If element.TryGetProperty("call_window_end", str) Then campaign.CallWindowEnd = str
            If element.TryGetProperty("call_window_days", str) Then campaign.CallWindowDays = str

            Return campaign
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ParseOutboundAttempt(element As JsonElement) As OutboundAttemptHistory
        Try
            Dim attempt As New OutboundAttemptHistory()
            Dim str As String = Nothing
            Dim num As Integer

            If element.TryGetProperty("id", num) Then attempt.Id = num
            If element.TryGetProperty("sip_status", str) Then attempt.SipStatus = str
            If element.TryGetProperty("disposition", str) Then attempt.Disposition = str
            If element.TryGetProperty("operator_name", str) Then attempt.OperatorName = str
            If element.TryGetProperty("comment", str) Then attempt.Comment = str

            If element.TryGetProperty("duration_sec", num) Then attempt.DurationSec = num
            If element.TryGetProperty("wrap_up_sec", num) Then attempt.WrapUpSec = num

            Dim dt As DateTime
            ' Both timestamps share dt, but each is assigned only when its key exists and parses,
            ' so a bad ended_at leaves EndedAt untouched rather than copying StartedAt.
            If element.TryGetProperty("started_at", str) AndAlso DateTime.TryParse(str, dt) Then attempt.StartedAt = dt
            If element.TryGetProperty("ended_at", str) AndAlso DateTime.TryParse(str, dt) Then attempt.EndedAt = dt

            Return attempt
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A missing is_final or is_active key leaves that flag at the object's default, because the
    ''' shared bool is copied only on success.
    ''' </summary>
    Private Function ParseOutboundDisposition(element As JsonElement) As OutboundDisposition
        Try
            Dim disp As New OutboundDisposition()
            Dim str As String = Nothing
            Dim num As Integer
            Dim bool As Boolean

            If element.TryGetProperty("id", num) Then disp.Id = num
            If element.TryGetProperty("name", str) Then disp.Name = str
            If element.TryGetProperty("is_final", bool) Then disp.IsFinal = bool
            If element.TryGetProperty("is_active", bool) Then disp.IsActive = bool
            If element.TryGetProperty("sort_order", num) Then disp.SortOrder = num

            Return disp
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the disposition parser, but without the final flag.
    ''' </summary>
    Private Function ParseOutboundTag(element As JsonElement) As OutboundTag
        Try
            Dim tag As New OutboundTag()
            Dim str As String = Nothing
            Dim num As Integer
            Dim bool As Boolean

            If element.TryGetProperty("id", num) Then tag.Id = num
            If element.TryGetProperty("name", str) Then tag.Name = str
            If element.TryGetProperty("is_active", bool) Then tag.IsActive = bool
            If element.TryGetProperty("sort_order", num) Then tag.SortOrder = num

            Return tag
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Options stays a single string as sent by the server; how it is split into choices is not
    ''' decided here.
    ''' </summary>
    Private Function ParseOutboundField(element As JsonElement) As OutboundField
        Try
            Dim field As New OutboundField()
            Dim str As String = Nothing
            Dim num As Integer
            Dim bool As Boolean

            If element.TryGetProperty("id", num) Then field.Id = num
            If element.TryGetProperty("name", str) Then field.Name = str
            If element.TryGetProperty("field_type", str) Then field.FieldType = str
            If element.TryGetProperty("is_required", bool) Then field.IsRequired = bool
            If element.TryGetProperty("options", str) Then field.Options = str
            If element.TryGetProperty("sort_order", num) Then field.SortOrder = num

            Return field
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ParseOutboundContact(element As JsonElement) As OutboundContact
        Try
            Dim contact As New OutboundContact()
            Dim str As String = Nothing
            Dim num As Integer
            Dim dt As DateTime

            If element.TryGetProperty("id", num) Then contact.Id = num
            If element.TryGetProperty("full_name", str) Then contact.FullName = str
            If element.TryGetProperty("phone", str) Then contact.Phone = str
            If element.TryGetProperty("status", str) Then contact.Status = str
            If element.TryGetProperty("attempts_count", num) Then contact.AttemptsCount = num
            ' NextCallAt is set only when the key exists and its text parses as a date; otherwise
            ' it keeps its default.
            If element.TryGetProperty("next_call_at", str) AndAlso DateTime.TryParse(str, dt) Then contact.NextCallAt = dt

            Return contact
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pairs a field id with its raw string value. A missing field_id leaves FieldId at its
    ''' default, which callers cannot tell apart from a real id equal to that default.
    ''' </summary>
    Private Function ParseOutboundFieldValue(element As JsonElement) As OutboundFieldValue
        Try
            Dim fieldValue As New OutboundFieldValue()
            Dim str As String = Nothing
            Dim num As Integer

            If element.TryGetProperty("field_id", num) Then fieldValue.FieldId = num
            If element.TryGetProperty("value", str) Then fieldValue.Value = str

            Return fieldValue
        Catch
            Return Nothing
        End Try
    End Function

End Class
