Imports System.Windows.Forms
Imports SIPSorcery.Net
Imports FlacBox

Imports System.Drawing
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports NAudio.Wave
Imports SIPSorcery.Media
Imports SIPSorcery.SIP
Imports SIPSorcery.SIP.App
Imports SIPSorcery.Sys
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports System.Media
Imports System.IO.IsolatedStorage
Imports SIPSorceryMedia.Windows
Imports System.Threading.Tasks
Imports Microsoft.Extensions.Logging


Imports Microsoft.Win32
Imports System.Web

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Streams the installer at downloadUrl into a new file in the temp folder and returns that
    ''' file's path. It reads and writes in 81,920-byte chunks, so the whole installer never sits in
    ''' memory. It calls progressCallback once with (0, hasTotal) before the body is read. After
    ''' that it calls it once per chunk with a percentage, but only when the server sent a positive
    ''' Content-Length. HTTP status errors and I/O errors are not caught here, so they reach the
    ''' caller.
    ''' </summary>
    Private Async Function DownloadInstallerToTempAsync(downloadUrl As String,
                                                        latestVersion As String,
                                                        progressCallback As Action(Of Integer, Boolean)) As Task(Of String)
        ' Only digits and dots from the version go into the file name, so "v1.2.3-beta" becomes
        ' "1.2.3". A Nothing version, or one with no digits or dots, leaves an empty string, which
        ' the next line turns into "latest".
        Dim safeVersion = New String((If(latestVersion, "")).Where(Function(ch) Char.IsDigit(ch) OrElse ch = "."c).ToArray())
        If String.IsNullOrWhiteSpace(safeVersion) Then safeVersion = "latest"

        ' The timestamp goes down to the second, so each download gets its own file. Two downloads
        ' within the same second share a name, and FileMode.Create below overwrites the earlier
        ' file.
        Dim filePath = Path.Combine(Path.GetTempPath(), $"OmniPhone_Setup_{safeVersion}_{Date.Now:yyyyMMdd_HHmmss}.exe")

        Dim handler As New HttpClientHandler()
        Using client As New HttpClient(handler)
            client.Timeout = TimeSpan.FromMinutes(10)

            ' ResponseHeadersRead makes GetAsync finish once the headers arrive, so the body can
            ' be read as a stream below instead of being buffered first.
            Using response = Await client.GetAsync(downloadUrl, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()

                Dim totalBytes = response.Content.Headers.ContentLength
                ' A missing or zero Content-Length makes hasTotal False, so the dialog can only
                ' show an indeterminate bar.
                Dim hasTotal = totalBytes.HasValue AndAlso totalBytes.Value > 0
                progressCallback.Invoke(0, hasTotal)

                Using sourceStream = Await response.Content.ReadAsStreamAsync()
                    Using targetStream As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None, 81920, True)
                        Dim buffer(81919) As Byte
                        Dim downloadedBytes As Long = 0

                        Do
                            Dim readBytes = Await sourceStream.ReadAsync(buffer, 0, buffer.Length)
                            ' ReadAsync returns 0 only at the end of the body, which ends the
                            ' copy.
                            If readBytes <= 0 Then Exit Do

                            Await targetStream.WriteAsync(buffer, 0, readBytes)
                            downloadedBytes += readBytes

                            If hasTotal Then
                                ' For example, 40,960 of 102,400 bytes gives 4,096,000 \ 102,400 =
                                ' 40. The clamp holds the value at 100 if the body turns out
                                ' longer than the Content-Length said.
                                Dim percent = CInt(Math.Min(100L,
                                                            Math.Max(0L, (downloadedBytes * 100L) \ totalBytes.Value)))
                                progressCallback.Invoke(percent, True)
                            End If
                        Loop
                    End Using
                End Using
            End Using
        End Using
        Return filePath
    End Function

    ''' <summary>
    ''' Shows a progress dialog, downloads the installer with DownloadInstallerToTempAsync, closes
    ''' the dialog and starts the installer. If the installer starts, it saves the settings and
    ''' closes the form. Any download error is shown in a message box, and the dialog and the
    ''' in-progress flag are always cleaned up.
    ''' </summary>
    Private Async Function DownloadAndInstallUpdateAsync() As Task
        Dim progressPromptForm As Form = Nothing
        Dim progressLabel As Label = Nothing
        Dim progressBar As ProgressBar = Nothing

        ' Interlocked.Exchange returns the old value. A second call made while one is running sees
        ' 1 and leaves without touching the flag, because only the call that set it resets it in
        ' Finally.
        If Interlocked.Exchange(_updateInstallInProgress, 1) = 1 Then
            Return
        End If

        ' The dialog is created before the URL check, so Finally must dispose it even on the early
        ' Return for a missing URL.
        Dim updateDialog = CreateUpdateProgressDialog()
        progressPromptForm = updateDialog.Item1
        progressLabel = updateDialog.Item2
        progressBar = updateDialog.Item3

        Try
            If String.IsNullOrWhiteSpace(_updateDownloadUrl) Then
                MessageBox.Show("Ссылка на обновление не настроена.", "Обновление", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            progressPromptForm.Show(Me)
            progressPromptForm.BringToFront()
            progressPromptForm.Refresh()

            ' The callback checks InvokeRequired itself, so it updates the controls correctly from
            ' whichever thread the download continues on.
            Dim installerPath = Await DownloadInstallerToTempAsync(_updateDownloadUrl, _updateLatestVersion,
                Sub(percent, hasTotal)
                    ' The dialog can be closed or disposed before a queued update runs, so each
                    ' control is checked again inside the action.
                    If progressPromptForm Is Nothing OrElse progressPromptForm.IsDisposed Then Return

                    Dim updateUiAction = Sub()
                                             If progressLabel Is Nothing OrElse progressLabel.IsDisposed Then Return
                                             If progressBar Is Nothing OrElse progressBar.IsDisposed Then Return

                                             If hasTotal Then
                                                 If progressBar.Style <> ProgressBarStyle.Blocks Then
                                                     progressBar.Style = ProgressBarStyle.Blocks
                                                 End If
                                                 progressBar.Minimum = 0
                                                 progressBar.Maximum = 100
                                                 progressBar.Value = Math.Max(0, Math.Min(100, percent))
                                                 progressLabel.Text = $"Загрузка обновления... {progressBar.Value}%"
                                             Else
                                                 If progressBar.Style <> ProgressBarStyle.Marquee Then
                                                     progressBar.Style = ProgressBarStyle.Marquee
                                                 End If
                                                 progressLabel.Text = "Загрузка обновления..."
                                             End If
                                         End Sub

                    If progressPromptForm.InvokeRequired Then
                        ' BeginInvoke only queues the update, so the download loop never waits for
                        ' the UI thread.
                        progressPromptForm.BeginInvoke(updateUiAction)
                    Else
                        updateUiAction()
                    End If
                End Sub)

            ' The dialog is closed before the installer starts, so it does not stay on screen over
            ' the installer.
            If Not progressPromptForm Is Nothing AndAlso Not progressPromptForm.IsDisposed Then
                progressPromptForm.Close()
            End If

            ' When the installer cannot be started, the app stays open, and the downloaded file is
            ' left in the temp folder.
            If Not LaunchInstaller(installerPath) Then
                MessageBox.Show("Не удалось запустить установщик обновления.", "Обновление", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            UpdateStatusBanner($"Запущено обновление до v{_updateLatestVersion}. Приложение закрывается...", Color.DarkOrange)
            ' The exit flag and the saved settings are put in place before Me.Close, so they are
            ' already set when the form's closing code runs.
            _isExiting = True
            SaveRegistrySettings()
            Me.Close()
        Catch ex As Exception
            ' This inner Try keeps a failure while closing the dialog from hiding the download
            ' error message below.
            Try
                If Not progressPromptForm Is Nothing AndAlso Not progressPromptForm.IsDisposed Then
                    progressPromptForm.Close()
                End If
            Catch
            End Try
            MessageBox.Show($"Не удалось скачать обновление: {ex.Message}", "Обновление", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If Not progressPromptForm Is Nothing Then
                progressPromptForm.Dispose()
            End If
            ' Reset on every path that got past the guard, so a later update attempt is possible.
            Interlocked.Exchange(_updateInstallInProgress, 0)
        End Try
    End Function

    ''' <summary>
    ''' Queued by CheckForUpdatesAsync through BeginInvoke. The download starts only if
    ''' ShowUpdatePromptDialog returns True.
    ''' </summary>
    Private Async Sub ShowUpdateAvailableDialog()
        Dim currentVersion = GetCurrentAppVersion()
        If Not ShowUpdatePromptDialog(currentVersion) Then Return
        Await DownloadAndInstallUpdateAsync()
    End Sub

    ''' <summary>
    ''' Asks the chat service for update info and caches the version, URL and release notes in the
    ''' form's fields. With showResult False, as for a background check, failures and "no updates"
    ''' stay silent. With True, as from the menu, they are reported in message boxes.
    ''' </summary>
    Private Async Function CheckForUpdatesAsync(Optional showResult As Boolean = False) As Task
        ' Same guard pattern as the install. A check started while another is running returns at
        ' once and shows nothing, even when showResult is True.
        If Interlocked.Exchange(_updateCheckInProgress, 1) = 1 Then Return

        Try
            If _chatService Is Nothing OrElse Not _chatService.IsLoggedIn Then
                If showResult Then
                    ' BeginInvoke posts the message box to the form's UI thread, whatever thread
                    ' this method continues on after its awaits.
                    BeginInvoke(Sub()
                                    MessageBox.Show("Сначала выполните вход в OmniPhone.", "Обновления", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End Sub)
                End If
                Return
            End If

            Dim updateInfo = Await _chatService.GetAppUpdateInfoAsync()
            If Not updateInfo.Success Then
                If showResult Then
                    BeginInvoke(New MethodInvoker(AddressOf ShowUpdateCheckError))
                End If
                Return
            End If

            ' When updates are switched off on the server, the cached fields are cleared, so a
            ' later install attempt finds no download URL.
            If Not updateInfo.UpdateEnabled Then
                _updateAvailable = False
                _updateLatestVersion = ""
                _updateDownloadUrl = ""
                _updateReleaseNotes = ""
                If showResult Then BeginInvoke(New MethodInvoker(AddressOf ShowNoUpdatesMessage))
                Return
            End If

            Dim currentVersion = GetCurrentAppVersion()
            Dim latestVersion = (If(updateInfo.LatestVersion, "")).Trim()
            ' The argument order matters: hasUpdate is True only when latestVersion is newer than
            ' the running version.
            Dim hasUpdate = IsVersionNewer(latestVersion, currentVersion)

            _updateAvailable = hasUpdate
            _updateLatestVersion = latestVersion
            _updateDownloadUrl = (If(updateInfo.DownloadUrl, "")).Trim()
            _updateReleaseNotes = (If(updateInfo.ReleaseNotes, "")).Trim()

            ' The dialog is queued after every successful check with updates enabled.
            ' _updateAvailable, set above, is what records whether the version is actually newer.
            BeginInvoke(New MethodInvoker(AddressOf ShowUpdateAvailableDialog))
        Catch ex As Exception
            If showResult Then
                BeginInvoke(Sub()
                                MessageBox.Show($"Не удалось проверить обновления: {ex.Message}", "Обновления", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            End Sub)
            End If
        Finally
            Interlocked.Exchange(_updateCheckInProgress, 0)
        End Try
    End Function
    ''' <summary>
    ''' A check from the menu passes True, so the user sees every outcome.
    ''' </summary>
    Private Async Sub mnuCheckUpdates_Click(sender As Object, e As EventArgs) Handles mnuCheckUpdates.Click
        Await CheckForUpdatesAsync(True)
    End Sub
    ''' <summary>
    ''' Places a call from the second-line banner input. It does nothing while another call is
    ''' active or on hold, when the service or input is missing, or when the input is blank.
    ''' </summary>
    Private Async Sub CallSecondLineFromBanner()
        If _sipService Is Nothing OrElse _secondLineInput Is Nothing OrElse _sipService.HasActiveCall OrElse _sipService.HasHeldCall Then Return

        Dim number = _secondLineInput.Text.Trim()
        If String.IsNullOrWhiteSpace(number) Then Return

        ' The button is disabled and _isDialing set for the whole MakeCallAsync await, which
        ' blocks a second click from starting another call.
        If Not _secondLineButton Is Nothing Then _secondLineButton.Enabled = False
        _isDialing = True
        UpdateCallButtonState()
        Try
            Dim success = Await _sipService.MakeCallAsync(number)
            ' The number is cleared only on success, so after a failed call it stays in the box to
            ' retry.
            If success Then _secondLineInput.Clear()
        Catch ex As Exception
            MessageBox.Show("Call Error: " & ex.Message)
        Finally
            ' Finally restores the dialing state and the button even when MakeCallAsync throws.
            _isDialing = False
            UpdateCallButtonState()
            If Not _secondLineButton Is Nothing Then _secondLineButton.Enabled = True
        End Try
    End Sub
End Class
