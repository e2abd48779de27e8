' Switches the user's presence status and loads the call topics used to tag calls.
' SetPresenceStatus updates local state and then logs out or starts registration. For Online or
' Away it sends a pause or unpause command through SyncPresenceWithServerAsync, which first needs
' a backend session from EnsureBackendSessionAsync. Tags and the force-tagging flag are cached by
' LoadCallTagsAsync, and PrepareCallTaggingAsync reloads them before showing, hiding or disabling
' the tag panel on the UI thread. Saving a tag records pending values and saves them at once only
' when no call is active or dialing.
Imports System.Threading.Tasks
Imports System.Text.Json
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports SIPSorcery.Net
Imports SIPSorcery.SIP
Imports SIPSorcery.SIP.App
Imports SIPSorceryMedia.Abstractions
Imports System.Windows.Forms.VisualStyles
Imports System.Security.Cryptography
Imports FlacBox
Imports OmniPhone.TrayNotificationManager

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Choosing the current status again still refreshes the menu checks and retries registration
    ''' or the server sync, so it works as a retry.
    ''' </summary>
    Private Async Sub SetPresenceStatus(status As PresenceStatus)
        If _presenceStatus = status Then
            UpdateStatusMenuChecks()
            If Not status = PresenceStatus.Offline AndAlso Not _isRegistered Then
                ' The toggle is skipped when the service already wants registration, so an attempt
                ' already in progress is not toggled again.
                If _sipService Is Nothing OrElse Not _sipService.IsRegistrationDesired Then
                    ToggleRegistration()
                End If
                UpdateRegistrationStatus()
            ElseIf _isRegistered Then
                Await SyncPresenceWithServerAsync(status)
            End If
            Return
        End If

        _presenceStatus = status

        If status = PresenceStatus.Offline Then
            PerformLogout()
        ElseIf Not _isRegistered Then
            If _sipService Is Nothing OrElse Not _sipService.IsRegistrationDesired Then
                ToggleRegistration()
            End If
        End If

        UpdateRegistrationStatus()
        UpdateOutboundOperatorState()

        ' If registration has not finished by this point the server is not told now, but choosing
        ' the same status later reaches the retry branch above.
        If Not _isRegistered Then
            Return
        End If

        Await SyncPresenceWithServerAsync(status)
    End Sub

    Private Async Function SyncPresenceWithServerAsync(status As PresenceStatus) As Task(Of Boolean)
        Try
            ' Only Online and Away map to a backend command, and any other status returns False
            ' without contacting the server.
            If status <> PresenceStatus.Online AndAlso status <> PresenceStatus.Away Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(_sipUser) Then
                Return False
            End If

            Dim hasSession = Await EnsureBackendSessionAsync()
            If Not hasSession Then
                Return False
            End If

            Dim command = If(status = PresenceStatus.Away, "pause", "unpause")
            Return Await _chatService.SendCallControlAsync(command, _sipUser)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries an existing login, then the stored session credentials, then an interactive dialog,
    ''' and reads the login state from _chatService after each attempt.
    ''' </summary>
    Private Async Function EnsureBackendSessionAsync() As Task(Of Boolean)
        If _chatService IsNot Nothing AndAlso _chatService.IsLoggedIn Then
            Return True
        End If

        If Not String.IsNullOrWhiteSpace(_sessionServer) AndAlso
           Not String.IsNullOrWhiteSpace(_sessionUsername) AndAlso
           Not String.IsNullOrWhiteSpace(_sessionPassword) Then
            Await LoginToChatAsync(_sessionServer, _sessionUsername, _sessionPassword, True)
            If _chatService IsNot Nothing AndAlso _chatService.IsLoggedIn Then
                Return True
            End If
        End If

        Using loginForm As New ChatLoginForm()
            If ShowDialogSafe(loginForm) = DialogResult.OK Then
                loginForm.SetLoginEnabled(False)
                Await LoginToChatAsync(loginForm.Server, loginForm.Username, loginForm.Password, False)
            End If
        End Using

        ' A cancelled dialog or a failed login gives False here.
        Return _chatService IsNot Nothing AndAlso _chatService.IsLoggedIn
    End Function

    Private Async Function LoadCallTagsAsync() As Task
        Try
            If _chatService Is Nothing OrElse Not _chatService.IsLoggedIn Then
                Return
            End If

            Dim response = Await _chatService.GetCallTagsAsync()
            ' A null tag list is replaced with an empty one, so the later Count check cannot fail.
            _callTags = If(response.Tags, New List(Of CallTag)())
            _forceTagging = response.ForceTagging
            UpdateTaggingEnabled(response.ForceTagging)
            ' Set only when the fetch succeeds, so after a swallowed error the next
            ' EnsureCallTagsLoadedAsync call fetches again.
            _callTagsLoaded = True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when tagging is enabled and at least one tag is cached; with refresh False
    ''' and tags already loaded, nothing is fetched.
    ''' </summary>
    Private Async Function EnsureCallTagsLoadedAsync(Optional refresh As Boolean = False) As Task(Of Boolean)
        If refresh OrElse Not _callTagsLoaded Then
            Await LoadCallTagsAsync()
        End If

        If Not _taggingEnabled Then
            Return False
        End If

        Return _callTags.Count > 0
    End Function

    Private Async Function PrepareCallTaggingAsync() As Task
        ' Forces a fresh fetch, so each call gets the tag list and tagging flag the server
        ' currently has.
        Dim hasTags = Await EnsureCallTagsLoadedAsync(True)
        If _taggingEnabled = False Then
            ' Invoke moves the UI work to the form's thread, because the await above may resume on
            ' another thread.
            If InvokeRequired Then
                Invoke(Sub() DisableTaggingUi())
            Else
                DisableTaggingUi()
            End If
        ElseIf Not hasTags Then
            If InvokeRequired Then
                Invoke(Sub() HideCallTagPanel())
            Else
                HideCallTagPanel()
            End If
        Else
            If InvokeRequired Then
                Invoke(Sub()
                           InitializeCallTagPanel()
                           ResetCallTaggingForNewCall()
                           ShowCallTagPanel()
                       End Sub)
            Else
                InitializeCallTagPanel()
                ResetCallTaggingForNewCall()
                ShowCallTagPanel()
            End If
        End If
    End Function

    Private Async Sub CallTagSave_Click(sender As Object, e As EventArgs)
        If _callTagSelected Is Nothing Then
            MessageBox.Show("Выберите тему звонка.", "Тегирование", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The selected tag and trimmed comment are stored as pending and marked confirmed before
        ' any save is attempted.
        _pendingTagId = _callTagSelected.Id
        _pendingTagComment = If(_callTagCommentText IsNot Nothing, _callTagCommentText.Text.Trim(), "")
        _pendingTagConfirmed = True

        If _callTagSelectionLabel IsNot Nothing Then
            _callTagSelectionLabel.Text = "Сохраняем тему звонка..."
            _callTagSelectionLabel.ForeColor = Color.Gray
        End If

        ' While a call is active or dialing, the save is deferred: the button is disabled and the
        ' panel hidden, with the pending values left set.
        If _isCallActive OrElse _isDialing OrElse (_sipService IsNot Nothing AndAlso _sipService.IsCallActive) Then
            If _callTagSaveButton IsNot Nothing Then
                _callTagSaveButton.Enabled = False
            End If
            HideCallTagPanel()
            Return
        End If

        Await SavePendingCallTagAsync()
    End Sub

End Class
