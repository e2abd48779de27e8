' Records finished call recordings for later upload and uploads them when a chat session is
' available. QueueUpload writes a JSON sidecar named "<recording>.upload.json" beside each
' recording. UploadPendingAsync later finds those sidecars under AppSettings.RecordingsRoot and
' sends each recording through ChatService. It deletes the sidecar on success, or when the
' recording is gone. CleanupRetention treats every sidecar and the recording it names as
' protected, so a file is only eligible for age-based deletion once its upload has succeeded.
Imports System.IO
Imports OmniPhone.Chat

Namespace Services
    Public NotInheritable Class RecordingUploadService
        ''' <summary>
        ''' Status log kept in the per-user local application data folder, separate from the
        ''' recordings tree, so retention cleanup never deletes it.
        ''' </summary>
        Private Shared ReadOnly UploadLogPath As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "OmniPhone",
            "recording_upload.log")

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shape of the sidecar JSON; ReadPayload must deserialize exactly what QueueUpload
        ''' serializes, so property names here are the file format.
        ''' </summary>
        Private Class UploadPayload
            Public Property FilePath As String
            Public Property CallId As String
            Public Property SipCallId As String
            Public Property Direction As String
            Public Property Number As String
            Public Property StartedAt As String
            Public Property DurationSeconds As Integer
        End Class

        ''' <summary>
        ''' Failures while logging are swallowed so a missing folder or locked log file never
        ''' interrupts queuing, uploading or cleanup.
        ''' </summary>
        Private Shared Sub LogStatus(message As String)
            Try
                Dim dir = Path.GetDirectoryName(UploadLogPath)
                If Not String.IsNullOrWhiteSpace(dir) Then
                    Directory.CreateDirectory(dir)
                End If
                File.AppendAllText(UploadLogPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {message}{Environment.NewLine}")
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Returns the sidecar path, or Nothing when there is no recording file to upload. Null
        ''' string fields become empty strings so the JSON never holds nulls.
        ''' </summary>
        Public Shared Function QueueUpload(info As RecordingInfo, callId As String) As String
            If info Is Nothing OrElse String.IsNullOrWhiteSpace(info.FilePath) Then
                Return Nothing
            End If

            If Not File.Exists(info.FilePath) Then
                Return Nothing
            End If

            Dim payload As New UploadPayload With {
                .FilePath = info.FilePath,
                .CallId = If(callId, ""),
                .SipCallId = If(info.SipCallId, ""),
                .Direction = If(info.Direction, ""),
                .Number = If(info.Number, ""),
                .StartedAt = info.StartedAt.ToString("o"),
                .DurationSeconds = info.DurationSeconds
            }

            Dim metaPath = info.FilePath & ".upload.json"
            Dim json = System.Text.Json.JsonSerializer.Serialize(payload)
            ' Overwrites any earlier sidecar for the same recording, so queuing twice yields one
            ' pending upload, not two.
            File.WriteAllText(metaPath, json)
            Return metaPath
        End Function

        ''' <summary>
        ''' Negative values disable cleanup. Zero makes the cutoff the current moment, so every
        ''' unprotected file created before now is removed.
        ''' </summary>
        Public Shared Sub CleanupRetention(retentionDays As Integer)
            If retentionDays < 0 Then Return

            Dim recordingsRoot = AppSettings.RecordingsRoot
            If Not Directory.Exists(recordingsRoot) Then Return

            ' Protected set compared case-insensitively, matching the case-insensitive Windows
            ' file system; it holds each sidecar and the recording path stored inside it.
            Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each metaPath In Directory.GetFiles(recordingsRoot, "*.upload.json", SearchOption.AllDirectories)
                paths.Add(metaPath)
                Dim payload = ReadPayload(metaPath)
                ' An unreadable sidecar still protects itself, but not any recording, because its
                ' target is unknown.
                If payload IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(payload.FilePath) Then
                    paths.Add(payload.FilePath)
                End If
            Next

            Dim cutoff = DateTime.Now.AddDays(-retentionDays)
            For Each filePath In Directory.GetFiles(recordingsRoot, "*", SearchOption.AllDirectories)
                If paths.Contains(filePath) Then Continue For
                Try
                    ' Age is judged by creation time. Example: retentionDays=30 deletes an
                    ' unprotected file created 31 days ago and keeps one created 29 days ago.
                    Dim createdAt = File.GetCreationTime(filePath)
                    If createdAt < cutoff Then
                        File.Delete(filePath)
                    End If
                Catch
                End Try
            Next

            ' Longest paths first, so child folders are removed before their parents are checked;
            ' a parent emptied by that removal is then deleted too. The root itself is never
            ' listed, so it survives.
            For Each dirPath In Directory.GetDirectories(recordingsRoot, "*", SearchOption.AllDirectories).OrderByDescending(Function(d) d.Length)
                Try
                    If Directory.GetFiles(dirPath).Length = 0 AndAlso Directory.GetDirectories(dirPath).Length = 0 Then
                        Directory.Delete(dirPath)
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Uploads run one at a time, each awaited before the next. A failed upload keeps its
        ''' sidecar, so the next call retries it.
        ''' </summary>
        Public Shared Async Function UploadPendingAsync(chatService As ChatService) As Task
            If chatService Is Nothing Then
                LogStatus("UploadPending: chatService is null")
                Return
            End If
            If Not chatService.IsLoggedIn Then
                LogStatus("UploadPending: not logged in")
                Return
            End If

            Dim recordingsRoot = AppSettings.RecordingsRoot
            If Not Directory.Exists(recordingsRoot) Then
                LogStatus($"UploadPending: recordings root missing '{recordingsRoot}'")
                Return
            End If

            Dim metaFiles = Directory.GetFiles(recordingsRoot, "*.upload.json", SearchOption.AllDirectories)
            LogStatus($"UploadPending: found {metaFiles.Length} meta file(s), uploadUrl='{chatService.RecordingUploadUrl}'")
            For Each metaPath In metaFiles
                Dim payload = ReadPayload(metaPath)
                If payload Is Nothing Then
                    LogStatus($"UploadPending: invalid meta '{metaPath}'")
                    Continue For
                End If

                ' A sidecar whose recording has vanished can never succeed, so it is deleted to
                ' stop repeated attempts.
                If String.IsNullOrWhiteSpace(payload.FilePath) OrElse Not File.Exists(payload.FilePath) Then
                    LogStatus($"UploadPending: missing file for meta '{metaPath}'")
                    SafeDelete(metaPath)
                    Continue For
                End If

                LogStatus($"UploadPending: upload try file='{payload.FilePath}' callId='{payload.CallId}' sipCallId='{payload.SipCallId}'")
                Dim startedAt = DateTime.Now
                ' Reads back the round-trip string written by QueueUpload.
                DateTime.TryParse(payload.StartedAt, startedAt)

                Dim result = Await chatService.UploadRecordingAsync(
                    chatService.RecordingUploadUrl,
                    payload.FilePath,
                    payload.CallId,
                    payload.SipCallId,
                    payload.Direction,
                    payload.Number,
                    startedAt,
                    payload.DurationSeconds
                )

                If result IsNot Nothing AndAlso result.Success Then
                    LogStatus($"UploadPending: success file='{payload.FilePath}'")
                    ' Removing the sidecar drops the recording's protection, leaving it to
                    ' CleanupRetention's age rule.
                    SafeDelete(metaPath)
                    Continue For
                End If

                ' Covers both a null result and a result without a message, so the log line always
                ' says something.
                Dim failureMessage = If(result?.Message, "")
                If String.IsNullOrWhiteSpace(failureMessage) Then
                    failureMessage = "<no message>"
                End If
                LogStatus($"UploadPending: failed file='{payload.FilePath}' msg='{failureMessage}'")
            Next
        End Function

        ''' <summary>
        ''' Any read or parse error yields Nothing; callers treat that as an invalid sidecar.
        ''' </summary>
        Private Shared Function ReadPayload(path As String) As UploadPayload
            Try
                Return System.Text.Json.JsonSerializer.Deserialize(Of UploadPayload)(File.ReadAllText(path))
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Sub SafeDelete(path As String)
            Try
                If File.Exists(path) Then
                    File.Delete(path)
                End If
            Catch
            End Try
        End Sub
    End Class
End Namespace
