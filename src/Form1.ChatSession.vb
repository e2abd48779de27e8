' Signs the operator in to the chat server and wires the resulting session into the form.
' LoginToChatAsync validates credentials, logs in, stores the session, applies role and recording
' settings, connects the real-time sockets and may offer a SIP registration. Control-touching work
' is posted to the UI thread with BeginInvoke, while network calls run on the awaiting context.
' Contacts, announcements and message history are loaded by the helpers and event handlers further
' down, which read the shared _chatService, _chatWebSocket and _chatPanel set up at login.
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports Microsoft.Win32
Imports SIPSorcery.SIP
Imports Svg
Imports OmniPhone.Chat

Partial Public Class Form1
    Inherits Form

    Private Async Function LoginToChatAsync(server As String, username As String, password As String, Optional skipSipRegister As Boolean = False) As Task
        ' Interlocked.Exchange sets the flag to 1 and returns its old value, so a second call made
        ' while a login is running sees 1 and returns at once; a missing chat service also ends
        ' the call here.
        If _chatService Is Nothing OrElse Interlocked.Exchange(_chatLoginInProgress, 1) = 1 Then Return
        Try
            LogUploadStatus($"ChatLogin: start server='{server}' user='{username}' skipSipRegister={skipSipRegister}")
            ' When the service already holds a session, no new login is made and only the local
            ' flag and contact list are refreshed.
            If _chatService.IsLoggedIn Then
                _isChatLoggedIn = True
                LogUploadStatus("ChatLogin: already logged in")
                ' Contacts load on the UI thread, as they fill the chat list, and this method
                ' returns without waiting for them.
                BeginInvoke(New MethodInvoker(AddressOf LoadChatDataAsync))
                Exit Function
            End If
            ' A blank server, user or password never reaches the server; the login form is shown
            ' instead.
            If String.IsNullOrWhiteSpace(server) OrElse String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
                LogUploadStatus("ChatLogin: missing server/username/password")
                BeginInvoke(New Action(Sub() ShowChatLogin()))
                Exit Function
            End If
            _chatService.Initialize(server)
            Dim resp = Await _chatService.LoginAsync(username, password)

            ' The credentials are kept in session fields only after the server accepts them.
            If resp.Success Then
                _sessionServer = server
                _sessionUsername = username
                _sessionPassword = password
                _isChatLoggedIn = True
                LogUploadStatus("ChatLogin: success")

                AppSettings.CurrentOperatorId = _chatService.CurrentUserId
                ApplyRecordingMode(resp.RecordingMode)
                ' Panel properties belong to UI controls, so they are set through BeginInvoke
                ' rather than from this continuation.
                BeginInvoke(New Action(Sub()
                                           _chatPanel.CurrentUserId = _chatService.CurrentUserId
                                           _chatPanel.CanCreateAnnouncements = CanCreateAnnouncements(resp.Role)
                                       End Sub))
                Task.Run(Function() LoadCallDataAsync())
                ' Re-announce presence to the newly connected server so it doesn't reset us to Offline.
                If _isRegistered AndAlso _presenceStatus <> PresenceStatus.Offline Then
                    Try
                        Await SyncPresenceWithServerAsync(_presenceStatus)
                    Catch ex As Exception
                    End Try
                End If
                ' Connect chat WebSocket for real-time event push
                Task.Run(Function() ConnectChatWebSocketAsync())
                ' The supervisor client is created and handed to the panel only when this chat
                ' socket connect returns True.
                If Await _chatWebSocket.ConnectAsync(_chatService.BaseUrl, _chatService.SessionToken) Then
                    _supervisorWebSocket = New SupervisorWebSocketClient()
                    AddHandler _supervisorWebSocket.AmiEventReceived, AddressOf OnAmiEventReceived
                    Await _supervisorWebSocket.ConnectAsync(_chatService.BaseUrl, _chatService.SessionToken)
                    BeginInvoke(New Action(Sub() _chatPanel.SetSupervisorService(_supervisorWebSocket)))
                Else
                    BeginInvoke(New Action(Sub()
                                           End Sub))
                End If
                ' With no SIP config the server is an empty string, so the check below fails and
                ' no dialog appears.
                Dim sipServer As String = If(resp.SipConfig IsNot Nothing, resp.SipConfig.Server, "")
                ' The SIP dialog is offered only if the caller did not ask to skip it and both the
                ' SIP server and SIP user name are non-blank.
                If Not skipSipRegister AndAlso resp.SipConfig IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(sipServer) AndAlso
                   Not String.IsNullOrWhiteSpace(resp.SipConfig.Username) Then
                    BeginInvoke(New Action(Sub() ShowSipLoginDialog(sipServer, resp.SipConfig.Username, resp.SipConfig.Password)))
                End If
            Else
                ' A rejected login reopens the form with the server's error text.
                LogUploadStatus($"ChatLogin: failed msg='{resp.ErrorMessage}'")
                BeginInvoke(New Action(Sub() ShowChatLogin(resp.ErrorMessage)))
            End If
        Catch ex As Exception
            ' Any exception, including one from a socket connect, also leads back to the login
            ' form with its message.
            LogUploadStatus($"ChatLogin: exception '{ex.Message}'")
            BeginInvoke(New Action(Sub() ShowChatLogin(ex.Message)))
        Finally
            ' Clearing the flag here runs on every path, early Exit Function included, so the next
            ' login attempt is not blocked.
            Interlocked.Exchange(_chatLoginInProgress, 0)
            LogUploadStatus("ChatLogin: done")
        End Try
    End Function

    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke, which is why it can set the panel and badges
    ''' directly.
    ''' </summary>
    Private Async Sub LoadChatDataAsync()
        Try
            ' Contacts are stored in _chatContacts before the panel and badges read them.
            Dim contacts = Await _chatService.GetContactsAsync()
            _chatContacts = contacts
            _chatPanel.SetContacts(contacts)
            UpdateChatNavBadge()
            UpdateAnnouncementsNavBadge()
            ' History is requested with Nothing; its result is not used here.
            Await _chatService.GetChatHistoryAsync(Nothing)
        Catch ex As Exception
            ' Silently ignore; user can retry by selecting a contact
        End Try
    End Sub

    Private Async Function LoadAnnouncementsAsync(Optional showView As Boolean = False) As Task
        Try
            Dim anns As List(Of Announcement)
            ' Without a logged-in session nothing is fetched and the panel keeps its current
            ' announcements.
            If _chatService IsNot Nothing AndAlso _chatService.IsLoggedIn Then
                anns = Await _chatService.GetAnnouncementsAsync()
                BeginInvoke(New Action(Sub()
                                           _chatPanel.SetAnnouncements(anns)
                                           ' The view is switched only when the caller asks, as
                                           ' the announcements handler does.
                                           If showView Then _chatPanel.ShowAnnouncements()
                                           UpdateAnnouncementsNavBadge()
                                       End Sub))
            End If
        Catch ex As Exception
            ' Silently ignore — user can retry by selecting the nav tab
        End Try
    End Function

    Private Async Sub OnChatSendMessage(sender As Object, e As SendMessageEventArgs)
        Try
            ' Messages go out over the WebSocket, not the HTTP service; failures are ignored.
            Await _chatWebSocket.SendMessageAsync(e.RecipientId, e.Text)
        Catch ex As Exception
        End Try
    End Sub

    Private Async Sub OnChatContactSelected(sender As Object, contact As OmniPhone.Chat.ChatContact)
        Try
            ' History for the chosen contact is fetched first, then shown on the UI thread.
            Dim messages = Await _chatService.GetChatHistoryAsync(contact.Id)
            BeginInvoke(New Action(Sub() _chatPanel.SetMessages(messages)))
            ' A contact with Id 0 gets its history but no read receipt.
            If contact.Id <> 0 Then Await _chatWebSocket.SendReadReceiptAsync(contact.Id)
            BeginInvoke(New Action(Sub()
                                       ' Badges are refreshed after the read receipt, so they can
                                       ' reflect the messages just read.
                                       UpdateChatNavBadge()
                                       UpdateAnnouncementsNavBadge()
                                   End Sub))
        Catch ex As Exception
        End Try
    End Sub

    Private Async Sub OnChatAnnouncementsRequested(sender As Object, e As EventArgs)
        ' Loads announcements and switches the panel to them.
        Await LoadAnnouncementsAsync(showView:=True)
    End Sub

End Class
