' Hosts the main window's chat integration alongside the call button's look and the
' side-navigation badges. InitializeChat creates the chat service, WebSocket client and chat
' panel, and wires their events to handlers here. Socket events arrive off the UI thread, so each
' handler marshals its work through BeginInvoke before touching the chat panel, the shared
' _contacts list or the nav badges. Login runs on a background task, either from stored settings
' or from the login dialog, and DisconnectChat unwinds the sockets, service and contact state. The
' call button's colours are recomputed from the dial text and the SIP service's call timestamps.
Imports System.ComponentModel
Imports OmniPhone.Chat
Imports OmniPhone.Services

Partial Public Class Form1
    Inherits Form

    'Обязательно для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    ' Settings properties
    Private _supervisorWebSocket As SupervisorWebSocketClient
    Private _notificationToast As NotificationToastForm

    ' Contacts properties
    Private _contacts As New BindingList(Of PhonebookContact)

    ' Chat properties
    Private _chatService As ChatService
    Private _chatWebSocket As ChatWebSocketClient
    Private _chatPanel As ChatPanel
    Private _isChatLoggedIn As Boolean
    ''' <summary>
    ''' Chat contacts used only as a fallback source for sender names in toast titles.
    ''' </summary>
    Private _chatContacts As List(Of ChatContact)

    ''' <summary>
    ''' Read by OpenChatForMessage, which expands the dialpad before switching to the messages view.
    ''' </summary>
    Private _dialpadCollapsed As Boolean
    ''' <summary>
    ''' Strip behind the call button; it is recoloured together with btnCall so both show the same
    ''' state.
    ''' </summary>
    Private _callBarPanel As Panel

    Friend WithEvents lstContacts As System.Windows.Forms.ListView
    Friend WithEvents pnlViewMessages As System.Windows.Forms.Panel

    Private WithEvents _sipService As SipService
    ''' <summary>
    ''' Muted grey pair used whenever the button is neither ready to dial nor tied to an answered
    ''' call.
    ''' </summary>
    Private Shared ReadOnly CallButtonInactiveBackColor As Color = Color.FromArgb(225, 225, 225)
    Private Shared ReadOnly CallButtonInactiveForeColor As Color = Color.FromArgb(80, 80, 80)

    ''' <summary>
    ''' Green means either a new call can be dialled from the typed number or a call is already
    ''' answered or held; everything else gets the grey pair. Both the bar and the button are
    ''' invalidated so the new colours repaint immediately. The early return lets this run before
    ''' the designer has created btnCall.
    ''' </summary>
    Private Sub ApplyCallButtonVisualState()
        If btnCall Is Nothing Then
            Return
        End If

        Dim greenMode = CanStartNewDialCallFromButton() OrElse HasAnsweredCallForButtonIndicator()
        If greenMode Then
            ApplyCallButtonColors(AppTheme.GreenSuccess, Color.White)
        Else
            ApplyCallButtonColors(CallButtonInactiveBackColor, CallButtonInactiveForeColor)
        End If

        If _callBarPanel IsNot Nothing Then
            _callBarPanel.Invalidate()
        End If
        btnCall.Invalidate()
    End Sub

    ''' <summary>
    ''' A missing SIP service does not block the green state; only a blank number, an in-progress
    ''' dial, a tagging lock or the service refusing a new call turn it off.
    ''' </summary>
    Private Function CanStartNewDialCallFromButton() As Boolean
        Dim hasNumber = Not String.IsNullOrWhiteSpace(GetDialNumberText())
        Dim canStartCall = _sipService Is Nothing OrElse _sipService.CanStartNewCall
        Return hasNumber AndAlso Not _isDialing AndAlso Not IsTaggingLocked() AndAlso canStartCall
    End Function

    ''' <summary>
    ''' A call counts as answered once the service records a start time, for either the active or
    ''' the held call, so a held call keeps the button green too.
    ''' </summary>
    Private Function HasAnsweredCallForButtonIndicator() As Boolean
        If _sipService Is Nothing Then
            Return False
        End If

        Return _sipService.CallStartTime.HasValue OrElse _sipService.HeldCallStartTime.HasValue
    End Function

    Private Sub ApplyCallButtonColors(backColor As Color, foreColor As Color)
        If _callBarPanel IsNot Nothing Then
            _callBarPanel.BackColor = backColor
        End If

        btnCall.BackColor = backColor
        btnCall.ForeColor = foreColor
    End Sub

    ''' <summary>
    ''' Appends one timestamped line per call to recording_upload.log in the user's local
    ''' application data folder under OmniPhone, creating the folder first. Any I/O failure is
    ''' swallowed so logging never interrupts the caller.
    ''' </summary>
    Private Sub LogUploadStatus(message As String)
        Try
            Dim dir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OmniPhone")
            Dim logPath = IO.Path.Combine(dir, "recording_upload.log")
            Dim directoryPath = IO.Path.GetDirectoryName(logPath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                IO.Directory.CreateDirectory(directoryPath)
            End If

            IO.File.AppendAllText(logPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {message}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets up both badges once: the message badge starts blank and the announcement badge shows
    ''' "!". Each is rounded with a radius of half its height, and a SizeChanged handler is attached
    ''' so the rounding can follow later size changes. The panel's SizeChanged keeps the badges
    ''' placed when the nav item resizes.
    ''' </summary>
    Private Sub InitializeChatNavBadge()
        If lblNavMessagesBadge IsNot Nothing Then
            lblNavMessagesBadge.Text = ""
            lblNavMessagesBadge.BringToFront()
            AddHandler lblNavMessagesBadge.SizeChanged, AddressOf OnChatNavBadgeSizeChanged
            ApplyRoundedRegion(lblNavMessagesBadge, lblNavMessagesBadge.Height \ 2)
            AddHandler lblNavMessagesBadge.Click, AddressOf OnChatNavBadgeClick
        End If

        If lblNavAnnouncementsBadge IsNot Nothing Then
            lblNavAnnouncementsBadge.Text = "!"
            lblNavAnnouncementsBadge.BringToFront()
            AddHandler lblNavAnnouncementsBadge.SizeChanged, AddressOf OnAnnouncementNavBadgeSizeChanged
            ApplyRoundedRegion(lblNavAnnouncementsBadge, lblNavAnnouncementsBadge.Height \ 2)
            AddHandler lblNavAnnouncementsBadge.Click, AddressOf OnAnnouncementNavBadgeClick
        End If

        If pnlNavMessages IsNot Nothing Then
            AddHandler pnlNavMessages.SizeChanged, AddressOf OnNavMessagesSizeChanged
            PositionChatNavBadges()
        End If
    End Sub

    ''' <summary>
    ''' The message badge hugs the right edge with an 8 pixel gap, and the announcement badge sits
    ''' at the top-left corner. Example: panel width 120 and badge width 24 give x = 88; Math.Max
    ''' stops a badge wider than the panel from going negative.
    ''' </summary>
    Private Sub PositionChatNavBadges()
        If pnlNavMessages Is Nothing Then
            Return
        End If

        If lblNavMessagesBadge IsNot Nothing Then
            Dim x = Math.Max(0, pnlNavMessages.Width - lblNavMessagesBadge.Width - 8)
            lblNavMessagesBadge.Location = New Point(x, 6)
            lblNavMessagesBadge.BringToFront()
        End If

        If lblNavAnnouncementsBadge IsNot Nothing Then
            lblNavAnnouncementsBadge.Location = New Point(6, 6)
            lblNavAnnouncementsBadge.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Takes the total unread count from the chat panel and hides the badge at zero or below.
    ''' Counts above 99 are capped, so 150 unread shows "99+". Without a chat panel the badge is
    ''' hidden.
    ''' </summary>
    Private Sub UpdateChatNavBadge()
        If lblNavMessagesBadge Is Nothing Then
            Return
        End If

        If _chatPanel Is Nothing Then
            lblNavMessagesBadge.Visible = False
            Return
        End If

        Dim unread = _chatPanel.GetTotalUnreadCount()
        If unread <= 0 Then
            lblNavMessagesBadge.Visible = False
        Else
            ' Text changes can change the badge width, so it is repositioned afterwards to stay
            ' right-aligned.
            lblNavMessagesBadge.Text = If(unread > 99, "99+", unread.ToString())
            lblNavMessagesBadge.Visible = True
            PositionChatNavBadges()
            lblNavMessagesBadge.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Shown only while the chat panel reports unread announcements; it is hidden when no panel
    ''' exists.
    ''' </summary>
    Private Sub UpdateAnnouncementsNavBadge()
        If lblNavAnnouncementsBadge Is Nothing Then
            Return
        End If

        If _chatPanel Is Nothing Then
            lblNavAnnouncementsBadge.Visible = False
            Return
        End If

        If Not _chatPanel.HasUnreadAnnouncements Then
            lblNavAnnouncementsBadge.Visible = False
            Return
        End If

        lblNavAnnouncementsBadge.Text = "!"
        lblNavAnnouncementsBadge.Visible = True
        PositionChatNavBadges()
        lblNavAnnouncementsBadge.BringToFront()
    End Sub


    ''' <summary>
    ''' Must run before any login, since every handler below dereferences _chatPanel. Any previous
    ''' content of the messages view is cleared so only this panel fills it.
    ''' </summary>
    Private Sub InitializeChat()
        _chatService = New ChatService()
        _chatWebSocket = New ChatWebSocketClient()

        _chatPanel = New ChatPanel With {.Dock = DockStyle.Fill}
        pnlViewMessages.Controls.Clear()
        pnlViewMessages.Controls.Add(_chatPanel)

        AddHandler _chatPanel.SendMessageRequested, AddressOf OnChatSendMessage
        AddHandler _chatPanel.ContactSelected, AddressOf OnChatContactSelected
        AddHandler _chatPanel.TypingStarted, AddressOf OnChatTypingStarted
        AddHandler _chatPanel.AnnouncementsRequested, AddressOf OnChatAnnouncementsRequested
        AddHandler _chatPanel.AnnouncementCreateRequested, AddressOf OnChatAnnouncementCreateRequested

        AddHandler _chatWebSocket.Connected, AddressOf OnChatConnected
        AddHandler _chatWebSocket.Disconnected, AddressOf OnChatDisconnected
        AddHandler _chatWebSocket.MessageReceived, AddressOf OnChatMessageReceived
        AddHandler _chatWebSocket.TypingReceived, AddressOf OnChatTypingReceived
        AddHandler _chatWebSocket.ReadReceived, AddressOf OnChatReadReceived
        AddHandler _chatWebSocket.UserOnline, AddressOf OnChatUserOnline
        AddHandler _chatWebSocket.UserOffline, AddressOf OnChatUserOffline
        AddHandler _chatWebSocket.OperatorStatusReceived, AddressOf OnChatOperatorStatusReceived
        AddHandler _chatWebSocket.AnnouncementReceived, AddressOf OnChatAnnouncementReceived
        AddHandler _chatWebSocket.ErrorOccurred, AddressOf OnChatError
    End Sub

    ''' <summary>
    ''' Reads server, username, remember flag and encrypted password from the chat settings key. The
    ''' password is decrypted only when the remember flag is nonzero, so without it the password
    ''' stays empty and no login starts. Login runs on the thread pool to keep the UI responsive,
    ''' and any settings or decryption failure is swallowed.
    ''' </summary>
    Private Sub TryAutoLoginChat()
        Try
            Dim server = SettingsHelper.GetRegistryValue(AppSettings.ChatRegistryPath, "Server", "")
            Dim username = SettingsHelper.GetRegistryValue(AppSettings.ChatRegistryPath, "Username", "")
            Dim remember = SettingsHelper.GetRegistryInt(AppSettings.ChatRegistryPath, "Remember", 0) <> 0
            Dim encryptedPassword = SettingsHelper.GetRegistryValue(AppSettings.ChatRegistryPath, "Password", "")
            Dim password = If(remember, SettingsHelper.DecryptPassword(encryptedPassword), "")

            If Not String.IsNullOrEmpty(server) AndAlso Not String.IsNullOrEmpty(username) AndAlso Not String.IsNullOrEmpty(password) Then
                Task.Run(Function() LoginToChatAsync(server, username, password))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' An optional error message is shown in the dialog first, which lets a failed login reopen the
    ''' dialog with its reason. On OK the entered credentials are passed to the background login. On
    ''' cancel the registration status is refreshed if the phone is not yet registered.
    ''' </summary>
    Private Sub ShowChatLogin(Optional errorMessage As String = Nothing)
        Using loginForm As New ChatLoginForm()
            If Not String.IsNullOrWhiteSpace(errorMessage) Then loginForm.ShowStatus(errorMessage, True)
            If ShowDialogSafe(loginForm) = DialogResult.OK Then
                Dim server = loginForm.Server
                Dim username = loginForm.Username
                Dim password = loginForm.Password
                Task.Run(Function() LoginToChatAsync(server, username, password))
            Else
                If Not _isRegistered Then
                    UpdateRegistrationStatus()
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Case and surrounding spaces are ignored. Example: " Admin " becomes "admin" and is allowed;
    ''' an empty or blank role is refused.
    ''' </summary>
    Private Function CanCreateAnnouncements(role As String) As Boolean
        If String.IsNullOrWhiteSpace(role) Then
            Return False
        End If

        Dim r = role.Trim().ToLowerInvariant()
        Return r = "manager" OrElse r = "supervisor" OrElse r = "admin"
    End Function

    Private Sub OnChatConnected(sender As Object, e As EventArgs)
    End Sub

    Private Sub OnChatDisconnected(sender As Object, reason As String)
        ' Cleared right away on the socket thread, while the panel and badges are updated later on
        ' the UI thread.
        _isChatLoggedIn = False
        ' A dropped socket raises this on its receive thread, so the controls change on the UI
        ' thread.
        Me.BeginInvoke(New Action(
            Sub()
                _chatPanel.CanCreateAnnouncements = False
                UpdateChatNavBadge()
                UpdateAnnouncementsNavBadge()
            End Sub))
    End Sub

    ''' <summary>
    ''' The message is always added and the unread counters refreshed, but a toast and sound follow
    ''' only for messages with visible text.
    ''' </summary>
    Private Sub OnChatMessageReceived(sender As Object, message As ChatMessage)
        Me.BeginInvoke(New Action(
            Sub()
                _chatPanel.AddMessage(message)
                UpdateContactUnread(message.SenderId)
                UpdateChatNavBadge()

                If message Is Nothing OrElse String.IsNullOrWhiteSpace(message.Text) Then
                    Return
                End If

                Dim toastAccent As Color = Color.FromArgb(48, 156, 220)
                Dim senderName = GetChatSenderDisplayName(message)
                ' The click handler captures this message so the toast opens the matching
                ' conversation.
                Dim toastOnClick As Action = Sub() OpenChatForMessage(message)
                ' Title is the sender's display name; the body is cut to 90 characters.
                ShowNotificationToast("Новое сообщение: " & senderName, TruncateNotificationText(message.Text, 90),
                                      toastAccent,
                                      toastOnClick)
                PlayNotificationSound()
            End Sub))
    End Sub

    Private Sub OnChatReadReceived(sender As Object, readerId As Integer)
        Me.BeginInvoke(New Action(Sub() _chatPanel.MarkMessagesRead(readerId)))
    End Sub

    Private Sub OnChatTypingReceived(sender As Object, senderId As Integer)
        Me.BeginInvoke(New Action(Sub() _chatPanel.ShowTyping(senderId)))
    End Sub

    Private Sub OnChatUserOnline(sender As Object, userId As Integer)
        Me.BeginInvoke(New Action(
            Sub()
                _chatPanel.SetUserOnline(userId, True)
                If _contacts IsNot Nothing Then
                    ' Contacts are matched through their Tag id; entries without a Tag are
                    ' skipped.
                    Dim contact = _contacts.FirstOrDefault(Function(x) x.Tag IsNot Nothing AndAlso x.Tag.Id = userId)
                    If contact IsNot Nothing Then
                        contact.IsOnline = True
                    End If
                End If
                Dim filter = ""
                ' The search text is used as the filter only when the placeholder label is hidden,
                ' so the placeholder itself never filters the list.
                If lblSearchPlaceholder IsNot Nothing AndAlso Not lblSearchPlaceholder.Visible AndAlso txtSearch IsNot Nothing Then
                    filter = txtSearch.Text
                End If
                RefreshContactsList(filter)
            End Sub))
    End Sub

    Private Sub OnChatUserOffline(sender As Object, userId As Integer)
        Me.BeginInvoke(New Action(
            Sub()
                _chatPanel.SetUserOnline(userId, False)
                If _contacts IsNot Nothing Then
                    Dim contact = _contacts.FirstOrDefault(Function(x) x.Tag IsNot Nothing AndAlso x.Tag.Id = userId)
                    If contact IsNot Nothing Then
                        contact.IsOnline = False
                    End If

                    Dim filter = ""
                    If lblSearchPlaceholder IsNot Nothing AndAlso Not lblSearchPlaceholder.Visible AndAlso txtSearch IsNot Nothing Then
                        filter = txtSearch.Text
                    End If
                    RefreshContactsList(filter)
                End If
            End Sub))
    End Sub

    ''' <summary>
    ''' Pushes the new status to the chat panel, then copies the status text and update time onto
    ''' the matching phonebook contact before redrawing the filtered list.
    ''' </summary>
    Private Sub OnChatOperatorStatusReceived(sender As Object, e As OperatorStatusEventArgs)
        Me.BeginInvoke(New Action(
            Sub()
                _chatPanel.UpdateContactStatus(e.UserId, e.Status, e.StatusText)
                If _contacts IsNot Nothing Then
                    Dim contact = _contacts.FirstOrDefault(Function(x) x.Tag IsNot Nothing AndAlso x.Tag.Id = e.UserId)
                    If contact IsNot Nothing Then
                        contact.StatusComment = e.StatusText
                        contact.StatusUpdatedAt = e.UpdatedAt
                    End If
                    Dim filter = If(lblSearchPlaceholder IsNot Nothing AndAlso Not lblSearchPlaceholder.Visible AndAlso txtSearch IsNot Nothing, txtSearch.Text, "")
                    RefreshContactsList(filter)
                End If
            End Sub))
    End Sub

    Private Sub OnChatError(sender As Object, errorMsg As String)
    End Sub

    ''' <summary>
    ''' Builds a modal dialog in code with a single-column layout of label and input rows; the last
    ''' row takes the remaining height for the body text. Returns Nothing when the user cancels or
    ''' leaves the title or body blank, with a warning in the blank case.
    ''' </summary>
    Private Function ShowAnnouncementDialog() As Announcement
        Using dialog As New Form()
            dialog.Text = "Новое объявление"
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MaximizeBox = False
            dialog.MinimizeBox = False
            dialog.ClientSize = New Size(360, 320)

            Dim panel As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .RowCount = 6,
                .ColumnCount = 1,
                .Padding = New Padding(12)
            }
            panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim titleLabel As New Label With {.Text = "Заголовок", .AutoSize = True}
            Dim titleInput As New TextBox With {.Dock = DockStyle.Fill}
            Dim importanceLabel As New Label With {.Text = "Важность", .AutoSize = True}
            Dim importanceInput As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            importanceInput.Items.AddRange({"Обычное", "Важное", "Критическое"})
            importanceInput.SelectedIndex = 0
            Dim bodyLabel As New Label With {.Text = "Текст", .AutoSize = True}
            Dim bodyInput As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}

            ' Right-to-left flow puts the first added button, Publish, at the far right.
            Dim buttons As New FlowLayoutPanel With {
                .Dock = DockStyle.Bottom,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(12),
                .Height = 50
            }
            Dim okButton As New Button With {.Text = "Опубликовать", .DialogResult = DialogResult.OK, .BackColor = AppTheme.BluePrimary, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Width = 110}
            okButton.FlatAppearance.BorderSize = 0
            Dim cancelBtn As New Button With {.Text = "Отмена", .DialogResult = DialogResult.Cancel, .Width = 90}
            buttons.Controls.Add(okButton)
            buttons.Controls.Add(cancelBtn)

            panel.Controls.Add(titleLabel, 0, 0)
            panel.Controls.Add(titleInput, 0, 1)
            panel.Controls.Add(importanceLabel, 0, 2)
            panel.Controls.Add(importanceInput, 0, 3)
            panel.Controls.Add(bodyLabel, 0, 4)
            panel.Controls.Add(bodyInput, 0, 5)

            ' The fill panel is added before the bottom-docked strip, so the strip is docked first
            ' and the panel fills only the space above it.
            dialog.Controls.Add(panel)
            dialog.Controls.Add(buttons)
            ' Enter triggers Publish and Escape triggers Cancel.
            dialog.AcceptButton = okButton
            dialog.CancelButton = cancelBtn

            If ShowDialogSafe(dialog) <> DialogResult.OK Then
                Return Nothing
            End If

            ' Both fields are trimmed before the check, so text made of spaces counts as empty.
            Dim title = titleInput.Text.Trim()
            Dim body = bodyInput.Text.Trim()
            If String.IsNullOrWhiteSpace(title) OrElse String.IsNullOrWhiteSpace(body) Then
                MessageBox.Show("Заполните заголовок и текст.", "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            ' Maps the list position to the value sent with the announcement: 0 "normal", 1
            ' "high", 2 "critical".
            Dim importance = "normal"
            Select Case importanceInput.SelectedIndex
                Case 1
                    importance = "high"
                Case 2
                    importance = "critical"
            End Select

            Return New Announcement With {
                .Title = title,
                .Body = body,
                .Importance = importance
            }
        End Using
    End Function

    ''' <summary>
    ''' Waits at most one second for each socket to close, so a stalled server cannot hang shutdown
    ''' for long. The supervisor socket is disposed and set to Nothing, while the chat socket object
    ''' is kept. Contacts are cleared and the server-loaded flag reset, so a later login reloads
    ''' them. Everything is inside one Try, so an exception skips the remaining steps silently.
    ''' </summary>
    Private Sub DisconnectChat()
        Try
            If _chatWebSocket IsNot Nothing Then
                _chatWebSocket.DisconnectAsync().Wait(1000)
            End If
            If _supervisorWebSocket IsNot Nothing Then
                _supervisorWebSocket.DisconnectAsync().Wait(1000)
                _supervisorWebSocket.Dispose()
                _supervisorWebSocket = Nothing
            End If
            If _chatService IsNot Nothing Then
                _chatService.Logout()
            End If
            _isChatLoggedIn = False
            _contactsLoadedFromServer = False
            If _contacts IsNot Nothing Then
                _contacts.Clear()
            End If
            If lstContacts IsNot Nothing Then
                RefreshContactsList("")
            End If
            _chatPanel.CanCreateAnnouncements = False
            UpdateChatNavBadge()
            UpdateAnnouncementsNavBadge()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One toast form is reused and recreated only once it has been disposed. It is shown with 3500
    ''' and the click callback, and failures are swallowed so a toast problem never breaks message
    ''' handling.
    ''' </summary>
    Private Sub ShowNotificationToast(title As String, body As String, accent As Color, onClick As Action)
        Try
            If _notificationToast Is Nothing OrElse _notificationToast.IsDisposed Then
                _notificationToast = New NotificationToastForm()
            End If
            _notificationToast.ShowToast(Me, title, body, accent, 3500, onClick)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Respects the user's sound setting; playback errors are ignored.
    ''' </summary>
    Private Sub PlayNotificationSound()
        If Not _notificationSoundEnabled Then
            Return
        End If

        Try
            System.Media.SystemSounds.Asterisk.Play()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the name carried by the message, then a chat contact with the sender's id. After
    ''' that it falls back to "User N" for a positive id, else a generic label.
    ''' </summary>
    Private Function GetChatSenderDisplayName(message As ChatMessage) As String
        If message Is Nothing Then
            Return "Сообщение"
        End If

        If Not String.IsNullOrWhiteSpace(message.SenderName) Then
            Return message.SenderName
        End If

        Dim contact = _chatContacts.FirstOrDefault(Function(c) c.Id = message.SenderId)
        If contact IsNot Nothing Then
            Return contact.ToString()
        End If

        Return If(message.SenderId > 0, $"User {message.SenderId}", "Сообщение")
    End Function

    ''' <summary>
    ''' Example: a 100-character text with maxLen 90 keeps the first 90 characters, drops trailing
    ''' spaces and adds "...". The result is at most 93 characters, and blank input gives an empty
    ''' string.
    ''' </summary>
    Private Function TruncateNotificationText(text As String, maxLen As Integer) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        Dim normalized = text.Trim()
        If normalized.Length <= maxLen Then
            Return normalized
        End If

        Return normalized.Substring(0, maxLen).TrimEnd() & "..."
    End Function

    ''' <summary>
    ''' Re-posts itself to the UI thread when called from elsewhere, since toast callbacks may run
    ''' off that thread.
    ''' </summary>
    Private Sub OpenChatForMessage(message As ChatMessage)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() OpenChatForMessage(message)))
            Return
        End If

        If _dialpadCollapsed Then
            SetDialpadCollapsed(False)
        End If

        SelectView(Form1.MainView.Messages)

        If _chatPanel IsNot Nothing Then
            Dim contactId As Integer = 0
            If message IsNot Nothing Then
                ' A message with RecipientId 0 selects contact id 0; otherwise the sender is
                ' selected. Example: sender 12 to recipient 5 opens contact 12.
                contactId = If(message.RecipientId = 0, 0, message.SenderId)
            End If
            _chatPanel.SelectContactById(contactId)
        End If
    End Sub

    Private Sub mnuChatLogin_Click(sender As Object, e As EventArgs) Handles mnuChatLogin.Click
        ShowChatLogin()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The Finally makes sure the base form is disposed even if disposing the designer
        ' components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
