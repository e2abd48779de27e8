' Adds three calls to the backend to the ChatService class: uploading a finished call recording,
' reading the agent's call statistics and reading live queue contents. Each call first checks
' IsLoggedIn and then uses the shared _httpClient against paths under _baseUrl. None of them lets
' an exception escape. The upload reports failure through its message, and the two readers return
' whatever object they had built so far, which is empty or all defaults when nothing was read.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports OmniPhone.Chat

Partial Public Class ChatService

    ''' <summary>
    ''' Sends the recording file and its call metadata as one multipart POST and returns a
    ''' SaveTagResult whose Success is True only for a 2xx response.
    ''' </summary>
    Public Async Function UploadRecordingAsync(uploadUrl As String, filePath As String,
                                                callId As String, sipCallId As String,
                                                direction As String, number As String,
                                                startedAt As Date, durationSeconds As Integer) As Task(Of SaveTagResult)
        ' Starts as a failure with an empty message, so each early return below reports failure
        ' without further setup.
        Dim result As New SaveTagResult With {.Success = False, .Message = ""}
        Try
            If Not IsLoggedIn Then
                result.Message = "Not logged in."
                Return result
            End If

            ' Checking first gives a readable message for a missing file instead of the exception
            ' text the FileStream constructor would produce.
            If String.IsNullOrWhiteSpace(filePath) OrElse Not IO.File.Exists(filePath) Then
                result.Message = "Recording file not found."
                Return result
            End If

            ' An empty or whitespace uploadUrl falls back to the default upload endpoint under
            ' _baseUrl.
            Dim url As String = uploadUrl
            If String.IsNullOrWhiteSpace(url) Then
                url = $"{_baseUrl}/api/recordings/upload/"
            End If

            Using content As New MultipartFormDataContent()
                ' Null arguments become empty strings, so each of these form fields is sent even
                ' when its value is unknown.
                content.Add(New StringContent(If(callId, "")), "call_id")
                content.Add(New StringContent(If(sipCallId, "")), "sip_call_id")
                content.Add(New StringContent(If(direction, "")), "direction")
                content.Add(New StringContent(If(number, "")), "number")
                ' The "o" round-trip format keeps fractional seconds and the Kind or offset
                ' information of startedAt.
                content.Add(New StringContent(startedAt.ToString("o")), "started_at")
                content.Add(New StringContent(durationSeconds.ToString()), "duration_sec")

                ' FileShare.Read lets other readers open the recording during the upload. The post
                ' happens inside this block because the stream must stay open until PostAsync has
                ' sent the body.
                Using fs As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Dim fileContent As New StreamContent(fs)
                    ' The part is labelled audio/flac whatever the file's extension is.
                    fileContent.Headers.ContentType = New MediaTypeHeaderValue("audio/flac")
                    content.Add(fileContent, "file", IO.Path.GetFileName(filePath))

                    Dim resp As HttpResponseMessage = Await _httpClient.PostAsync(url, content)
                    Dim respBody As String = Await resp.Content.ReadAsStringAsync()

                    If resp.IsSuccessStatusCode Then
                        result.Success = True
                    Else
                        ' The server's own message is preferred. If none is found, the status name
                        ' is used, so a 400 reply with no usable body gives "Upload failed:
                        ' BadRequest".
                        result.Message = ExtractApiMessage(respBody)
                        If String.IsNullOrWhiteSpace(result.Message) Then
                            result.Message = $"Upload failed: {resp.StatusCode}"
                        End If
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' File, network and parsing errors all end here, with Success still False.
            result.Message = $"Upload error: {ex.Message}"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads the statistics object from the backend and maps its fields onto a CallStats instance,
    ''' then fills some gaps from alternative keys and derived values.
    ''' </summary>
    Public Async Function GetStatsAsync() As Task(Of CallStats)
        Dim stats As New CallStats()
        Try
            If Not IsLoggedIn Then Return stats

            Dim url = $"{_baseUrl}/api/stats/"
            Dim response As HttpResponseMessage = Await _httpClient.GetAsync(url)
            Dim body As String = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                Using doc As JsonDocument = JsonDocument.Parse(body)
                    Dim root = doc.RootElement
                    Dim statsElem As JsonElement
                    ' Only fields nested under "stats" are read. If that key is absent, every
                    ' field keeps its default.
                    If root.TryGetProperty("stats", statsElem) Then
                        Dim intVal As Integer
                        ' Each field is assigned only when the lookup returns True. Otherwise it
                        ' keeps its default of zero.
                        If statsElem.TryGetProperty("total_calls", intVal) Then stats.TotalCalls = intVal
                        If statsElem.TryGetProperty("total_answered", intVal) Then stats.TotalAnswered = intVal
                        If statsElem.TryGetProperty("total_pct", intVal) Then stats.TotalPercent = intVal
                        If statsElem.TryGetProperty("incoming_total", intVal) Then stats.IncomingTotal = intVal
                        If statsElem.TryGetProperty("incoming_answered", intVal) Then stats.IncomingAnswered = intVal
                        If statsElem.TryGetProperty("incoming_pct", intVal) Then stats.IncomingPercent = intVal
                        If statsElem.TryGetProperty("outgoing_total", intVal) Then stats.OutgoingTotal = intVal
                        If statsElem.TryGetProperty("outgoing_answered", intVal) Then stats.OutgoingAnswered = intVal
                        If statsElem.TryGetProperty("outgoing_pct", intVal) Then stats.OutgoingPercent = intVal
                        If statsElem.TryGetProperty("talk_time_sec", intVal) Then stats.TalkTimeSeconds = intVal
                        If statsElem.TryGetProperty("busy_time_sec", intVal) Then stats.BusyTimeSeconds = intVal
                        If statsElem.TryGetProperty("away_time_sec", intVal) Then stats.AwayTimeSeconds = intVal
                        If statsElem.TryGetProperty("idle_time_sec", intVal) Then stats.IdleTimeSeconds = intVal
                        If statsElem.TryGetProperty("rejected_total", intVal) Then stats.RejectedTotal = intVal
                        If statsElem.TryGetProperty("rejected_pct", intVal) Then stats.RejectedPercent = intVal
                        If statsElem.TryGetProperty("talk_pct", intVal) Then stats.TalkPercent = intVal
                        If statsElem.TryGetProperty("busy_pct", intVal) Then stats.BusyPercent = intVal
                        If statsElem.TryGetProperty("away_pct", intVal) Then stats.AwayPercent = intVal
                        If statsElem.TryGetProperty("idle_pct", intVal) Then stats.IdlePercent = intVal
                        If statsElem.TryGetProperty("work_time_sec", intVal) Then stats.WorkTimeSeconds = intVal
                        Dim strVal As String = Nothing
                        If statsElem.TryGetProperty("talk_time_str", strVal) Then stats.TalkTimeStr = strVal
                        If statsElem.TryGetProperty("busy_time_str", strVal) Then stats.BusyTimeStr = strVal
                        If statsElem.TryGetProperty("away_time_str", strVal) Then stats.AwayTimeStr = strVal
                        If statsElem.TryGetProperty("idle_time_str", strVal) Then stats.IdleTimeStr = strVal
                        If statsElem.TryGetProperty("start_shift", strVal) Then stats.StartShift = strVal
                        If statsElem.TryGetProperty("work_time", strVal) Then stats.WorkTime = strVal

                        ' These alternative keys are consulted only while the primary value is
                        ' still zero. That happens when the primary key was absent, but also when
                        ' the server really sent zero.
                        If stats.TotalCalls = 0 AndAlso statsElem.TryGetProperty("total", intVal) Then stats.TotalCalls = intVal
                        If stats.IncomingTotal = 0 AndAlso statsElem.TryGetProperty("incoming", intVal) Then stats.IncomingTotal = intVal
                        If stats.OutgoingTotal = 0 AndAlso statsElem.TryGetProperty("outgoing", intVal) Then stats.OutgoingTotal = intVal
                        ' Answered incoming calls are derived from the missed count: 10 incoming
                        ' with 3 missed gives 7. Math.Max clamps an inconsistent 2 incoming with 5
                        ' missed to 0 rather than a negative value.
                        If stats.IncomingAnswered = 0 AndAlso statsElem.TryGetProperty("missed", intVal) Then
                            stats.IncomingAnswered = Math.Max(0, stats.IncomingTotal - intVal)
                        End If
                        ' The sum is used only when at least one part is nonzero, so a zero total
                        ' is left as it is.
                        If stats.TotalAnswered = 0 Then
                            If stats.IncomingAnswered > 0 OrElse stats.OutgoingAnswered > 0 Then
                                stats.TotalAnswered = stats.IncomingAnswered + stats.OutgoingAnswered
                            End If
                        End If
                        ' The percentage is derived only when there are calls to divide by. CInt
                        ' rounds half to even, so 1 answered out of 8 gives 12.5, which becomes
                        ' 12, while 7 out of 9 gives 78.
                        If stats.TotalPercent = 0 AndAlso stats.TotalCalls > 0 Then
                            stats.TotalPercent = CInt(stats.TotalAnswered * 100.0 / stats.TotalCalls)
                        End If
                    End If
                End Using
            End If
        Catch ex As Exception
        End Try
        ' After a failed request, a parse error or an exception, the caller gets defaults or
        ' partially filled stats, which cannot be told apart from real zero values.
        Return stats
    End Function

    ''' <summary>
    ''' Fetches every queue with its waiting callers and returns them as a QueueStatusResult.
    ''' </summary>
    Public Async Function GetQueueDetailsAsync() As Task(Of QueueStatusResult)
        ' Queues is created up front, so callers can enumerate it even when the request fails or
        ' the user is not logged in.
        Dim result As New QueueStatusResult With {.Queues = New List(Of QueueStatusQueue)}
        Try
            If Not IsLoggedIn Then Return result

            Dim url = $"{_baseUrl}/api/queue_details/"
            Dim response As HttpResponseMessage = Await _httpClient.GetAsync(url)
            Dim body As String = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then Return result

            Using doc As JsonDocument = JsonDocument.Parse(body)
                Dim root = doc.RootElement
                Dim status As String = Nothing
                root.TryGetProperty("status", status)
                ' The body must carry a status of "ok", compared case-insensitively. A missing
                ' status leaves Nothing, which fails the comparison and returns the empty result.
                If Not String.Equals(status, "ok", StringComparison.OrdinalIgnoreCase) Then Return result

                Dim queuesElem As JsonElement
                If root.TryGetProperty("queues", queuesElem) AndAlso queuesElem.ValueKind = JsonValueKind.Array Then
                    For Each qItem In queuesElem.EnumerateArray()
                        Dim qName As String = ""
                        qItem.TryGetProperty("name", qName)
                        ' Each queue gets its own caller list, and each caller copies the queue
                        ' name so it can be shown outside its queue.
                        Dim queue As New QueueStatusQueue With {.Name = qName, .Callers = New List(Of QueueCaller)}

                        Dim callersElem As JsonElement
                        If qItem.TryGetProperty("callers", callersElem) AndAlso callersElem.ValueKind = JsonValueKind.Array Then
                            ' Callers are kept in the order of the array. Position comes from the
                            ' server and is not used for sorting.
                            For Each cItem In callersElem.EnumerateArray()
                                Dim caller As New QueueCaller With {.QueueName = qName}
                                Dim v As Integer
                                Dim s As String = Nothing
                                ' Each caller field is set only when the lookup succeeds, so
                                ' absent values keep the QueueCaller defaults.
                                If cItem.TryGetProperty("position", v) Then caller.Position = v
                                If cItem.TryGetProperty("wait", v) Then caller.WaitSeconds = v
                                If cItem.TryGetProperty("callerid_num", s) Then caller.CallerNumber = s
                                If cItem.TryGetProperty("callerid_name", s) Then caller.CallerName = s
                                If cItem.TryGetProperty("dest", s) Then caller.Destination = s
                                queue.Callers.Add(caller)
                            Next
                        End If
                        ' A queue is added even when it has no callers array.
                        result.Queues.Add(queue)
                    Next
                End If
            End Using
        Catch ex As Exception
        End Try
        ' If an exception stops the loops, the queues already added are still returned.
        Return result
    End Function

End Class
