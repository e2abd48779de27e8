' Shows one of three views at a time: a contact list, a conversation with one contact, or a list
' of announcements. ShowContacts, ShowChat and ShowAnnouncements switch between them. The host
' pushes data in through SetContacts, SetMessages, AddMessage, SetAnnouncements and the status and
' unread update methods. The panel reports user actions only by raising events such as
' SendMessageRequested, ContactSelected and TypingStarted. Contacts are kept in _contacts, and
' each ListView item is tagged with the same object, so editing a contact and calling Invalidate
' is enough to repaint its row. Messages are not controls: they are painted in pnlMessages' Paint
' handler, and that painting sets the scroll range that ScrollToBottom relies on.
Imports OmniPhone.Chat
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Partial Public Class ChatPanel
    Inherits Panel

    ''' <summary>
    ''' Master list of contacts, including the general chat with Id 0. The ListView may show only a
    ''' filtered subset of it while a search is active, so lookups by Id search this list and not
    ''' the ListView items.
    ''' </summary>
    Private _contacts As New BindingList(Of ChatContact)
    ''' <summary>
    ''' Messages of the conversation currently drawn. SetMessages sorts them by Timestamp, but
    ''' AddMessage appends, so drawing order for added messages is arrival order.
    ''' </summary>
    Private _messages As New List(Of ChatMessage)
    Private _selectedContact As ChatContact = Nothing
    ''' <summary>
    ''' Compared with SenderId to set IsOutgoing, and with contact Ids to hide the user from the
    ''' list. The comparison happens only when SetContacts, SetMessages or AddMessage runs, so this
    ''' must be set before those calls.
    ''' </summary>
    Private _currentUserId As Integer = 0
    ''' <summary>
    ''' Single-shot timer started by ShowTyping. Its Tick handler stops it and restores the normal
    ''' status line, so "печатает..." stays for about two seconds.
    ''' </summary>
    Private _typingTimer As Timer
    ''' <summary>
    ''' Time TypingStarted was last raised. Starting at Date.MinValue makes the first keystroke in a
    ''' session always raise the event.
    ''' </summary>
    Private _lastTypingSent As Date = Date.MinValue
    ''' <summary>
    ''' Holds 1x48 images and is set only as SmallImageList. A ListView takes its row height from
    ''' the small image height, so every owner-drawn row is 48 px tall: room for the 36 px avatar
    ''' and the name and status lines.
    ''' </summary>
    Private _dummyImageList As ImageList
    ''' <summary>
    ''' Announcements currently shown, sorted newest first by SetAnnouncements.
    ''' </summary>
    Private _announcements As New List(Of Announcement)
    ''' <summary>
    ''' Gates both the visibility of the "+" button and its click handler.
    ''' </summary>
    Private _canCreateAnnouncements As Boolean = False
    Private _supervisorService As SupervisorWebSocketClient
    ''' <summary>
    ''' Drives the red style of the "!" button. SetAnnouncementsUnread keeps it False while the
    ''' announcements view is visible.
    ''' </summary>
    Private _hasUnreadAnnouncements As Boolean = False

    ' Цвета в стиле Telegram
    Private ReadOnly _blueColor As Color = AppTheme.BluePrimary   ' Основной цвет кнопок
    Private ReadOnly _darkBlueColor As Color = AppTheme.BluePrimary ' Цвет для заголовков
    Private ReadOnly _greenColor As Color = Color.FromArgb(65, 209, 115) ' Онлайн статус
    Private ReadOnly _grayColor As Color = Color.FromArgb(180, 180, 180) ' Оффлайн статус
    Private ReadOnly _lightGrayColor As Color = Color.FromArgb(245, 245, 245) ' Фон
    Private ReadOnly _outgoingBubbleColor As Color = AppTheme.BluePrimary ' Моё сообщение
    Private ReadOnly _incomingBubbleColor As Color = Color.FromArgb(230, 230, 230) ' Входящее

    ''' <summary>
    ''' Carries the selected contact's Id and the trimmed text. The panel does not add the message
    ''' to _messages itself; it appears only when AddMessage or SetMessages supplies it.
    ''' </summary>
    Public Event SendMessageRequested As EventHandler(Of SendMessageEventArgs)
    ''' <summary>
    ''' Raised after the panel has already switched to the chat view and reset the contact's unread
    ''' count. _messages is not touched on selection, so the previous conversation stays drawn until
    ''' SetMessages is called.
    ''' </summary>
    Public Event ContactSelected As EventHandler(Of Chat.ChatContact)
    ''' <summary>
    ''' Carries the Id of the contact being typed to. txtMessage_TextChanged limits it to once per
    ''' three seconds.
    ''' </summary>
    Public Event TypingStarted As EventHandler(Of Integer)
    ''' <summary>
    ''' Raised after the view has returned to the list and the selection has been cleared.
    ''' </summary>
    Public Event BackClicked As EventHandler
    ''' <summary>
    ''' The "!" button only raises this event. Switching the view is done by calling
    ''' ShowAnnouncements.
    ''' </summary>
    Public Event AnnouncementsRequested As EventHandler
    ''' <summary>
    ''' Raised only while CanCreateAnnouncements is True.
    ''' </summary>
    Public Event AnnouncementCreateRequested As EventHandler

    Public Property CurrentUserId As Integer
        Get
            Return _currentUserId
        End Get
        Set(value As Integer)
            _currentUserId = value
        End Set
    End Property

    Public ReadOnly Property SelectedContact As ChatContact
        Get
            Return _selectedContact
        End Get
    End Property

    ''' <summary>
    ''' The setter also shows or hides the "+" button, so the permission and the UI stay in step.
    ''' </summary>
    Public Property CanCreateAnnouncements As Boolean
        Get
            Return _canCreateAnnouncements
        End Get
        Set(value As Boolean)
            _canCreateAnnouncements = value
            If btnAnnouncementAdd IsNot Nothing Then
                btnAnnouncementAdd.Visible = value
            End If
        End Set
    End Property

    Public ReadOnly Property HasUnreadAnnouncements As Boolean
        Get
            Return _hasUnreadAnnouncements
        End Get
    End Property

    Public Sub SetSupervisorService(service As SupervisorWebSocketClient)
        _supervisorService = service
    End Sub

    ''' <summary>
    ''' While the announcements view is visible the user is already looking at it, so the flag is
    ''' forced to False whatever the argument. For example, SetAnnouncementsUnread(True) with the
    ''' view open leaves the button in its normal style.
    ''' </summary>
    Public Sub SetAnnouncementsUnread(hasUnread As Boolean)
        If pnlAnnouncements IsNot Nothing AndAlso pnlAnnouncements.Visible Then
            _hasUnreadAnnouncements = False
        Else
            _hasUnreadAnnouncements = hasUnread
        End If
        UpdateAnnouncementsButtonStyle()
    End Sub

    ''' <summary>
    ''' Builds the control tree and ends on the contact view. The typing timer is created here but
    ''' runs only after ShowTyping starts it.
    ''' </summary>
    Public Sub New()
        InitializeComponents()
        SetupTypingTimer()
    End Sub

    Private Sub InitializeComponents()
        BackColor = Color.White

        components = New System.ComponentModel.Container()

        ' ===== Панель контактов =====
        pnlContactsList = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }

        ' --- Поиск в стиле Telegram ---
        Dim pnlSearch As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 50,
            .Padding = New Padding(10),
            .BackColor = Color.White
        }

        ' Внутренний контейнер поиска
        Dim pnlSearchInner As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }

        btnAnnouncements = New Button() With {
            .Dock = DockStyle.Right,
            .Width = 34,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.HoverLight,
            .ForeColor = AppTheme.BluePrimary,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .Text = "!",
            .Cursor = Cursors.Hand
        }
        btnAnnouncements.FlatAppearance.BorderSize = 0
        btnAnnouncements.FlatAppearance.MouseOverBackColor = AppTheme.HoverLight
        btnAnnouncements.FlatAppearance.MouseDownBackColor = AppTheme.HoverLight
        UpdateAnnouncementsButtonStyle()

        txtSearch = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 10),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = AppTheme.HoverLight,
            .ForeColor = Color.DimGray
        }

        txtSearch.Text = "Поиск..."
        pnlSearchInner.Controls.Add(txtSearch)
        pnlSearchInner.Controls.Add(btnAnnouncements)
        pnlSearch.Controls.Add(pnlSearchInner)

        ' --- Список контактов ---
        _dummyImageList = New ImageList(components) With {.ImageSize = New Size(1, 48)}

        lstContacts = New ListView() With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .HeaderStyle = ColumnHeaderStyle.None,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("Segoe UI", 10),
            .OwnerDraw = True,
            .SmallImageList = _dummyImageList
        }

        lstContacts.Columns.Add("Name", 300)

        pnlContactsList.Controls.Add(lstContacts)
        pnlContactsList.Controls.Add(pnlSearch)

        ' ===== Часть с чатом =====
        pnlChatArea = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = AppTheme.BackgroundLight,
            .Visible = False
        }

        ' --- Заголовок чата (как в Telegram) ---
        pnlChatHeader = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 60,
            .BackColor = Color.White
        }

        ' Линия внизу заголовка
        Dim pnlHeaderBorder As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 1,
            .BackColor = AppTheme.BorderLight
        }
        pnlChatHeader.Controls.Add(pnlHeaderBorder)

        ' Кнопка "Назад" (иконка стрелки)
        btnBack = New Button() With {
            .Size = New Size(40, 40),
            .Location = New Point(10, 10),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = AppTheme.BluePrimary,
            .Font = New Font("Segoe UI", 14),
            .Text = "←",
            .Visible = True,
            .Cursor = Cursors.Hand
        }

        btnBack.FlatAppearance.BorderSize = 0
        btnBack.FlatAppearance.MouseDownBackColor = AppTheme.HoverLight
        btnBack.FlatAppearance.MouseOverBackColor = AppTheme.HoverLight

        ' Точка статуса
        pnlOnlineDot = New Panel() With {
            .Size = New Size(10, 10),
            .Location = New Point(60, 28),
            .BackColor = AppTheme.GrayNeutral
        }

        ' Скругление для точки
        Using path As New GraphicsPath()
            path.AddEllipse(0, 0, 10, 10)
            pnlOnlineDot.Region = New Region(path)
        End Using

        ' Заголовок с именем контакта
        lblChatTitle = New Label() With {
            .AutoSize = True,
            .Location = New Point(78, 12),
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = AppTheme.TextDark,
            .Text = "Выберите контакт"
        }

        ' Статус (онлайн/оффлайн)
        lblOnlineStatus = New Label() With {
            .AutoSize = True,
            .Location = New Point(78, 34),
            .Font = New Font("Segoe UI", 9),
            .ForeColor = Color.Gray,
            .Text = ""
        }

        pnlChatHeader.Controls.Add(btnBack)
        pnlChatHeader.Controls.Add(pnlOnlineDot)
        pnlChatHeader.Controls.Add(lblChatTitle)
        pnlChatHeader.Controls.Add(lblOnlineStatus)
        AddHandler pnlChatHeader.Resize, AddressOf pnlChatHeader_Resize
        LayoutChatHeader()

        ' --- Область сообщений ---
        pnlMessages = New DoubleBufferedPanel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = AppTheme.BackgroundLight,
            .Padding = New Padding(10)
        }

        ' --- Поле ввода в стиле Telegram ---
        pnlInput = New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 70,
            .BackColor = Color.White,
            .Padding = New Padding(15)
        }

        ' Добавляем верхнюю границу поля ввода
        Dim pnlInputBorder As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 1,
            .BackColor = AppTheme.BorderLight
        }
        pnlInput.Controls.Add(pnlInputBorder)

        ' Поле ввода
        txtMessage = New TextBox() With {
            .Multiline = True,
            .Font = New Font("Segoe UI", 10.5),
            .BorderStyle = BorderStyle.None,
            .BackColor = AppTheme.HoverLight,
            .Height = 40,
            .Dock = DockStyle.Fill
        }

        ' Панель для поля ввода
        Dim pnlInputField As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = AppTheme.HoverLight,
            .Padding = New Padding(10, 10, 10, 5)
        }

        pnlInputField.Controls.Add(txtMessage)

        ' Кнопка отправки (за пределами панели поля)
        btnSend = New Button() With {
            .Size = New Size(50, 40),
            .Dock = DockStyle.Right,
            .Text = "➤",
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = AppTheme.BluePrimary,
            .Font = New Font("Segoe UI", 14),
            .Cursor = Cursors.Hand
        }
        btnSend.FlatAppearance.BorderSize = 0

        pnlInput.Controls.Add(pnlInputField)
        pnlInput.Controls.Add(btnSend)

        pnlChatArea.Controls.Add(pnlMessages)
        pnlChatArea.Controls.Add(pnlInput)
        pnlChatArea.Controls.Add(pnlChatHeader)

        ' ===== Объявления =====
        pnlAnnouncements = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Visible = False
        }

        pnlAnnouncementsHeader = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 60,
            .BackColor = Color.White
        }

        Dim pnlAnnouncementsHeaderBorder As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 1,
            .BackColor = AppTheme.BorderLight
        }
        pnlAnnouncementsHeader.Controls.Add(pnlAnnouncementsHeaderBorder)

        btnAnnouncementsBack = New Button() With {
            .Size = New Size(40, 40),
            .Location = New Point(10, 10),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = AppTheme.BluePrimary,
            .Font = New Font("Segoe UI", 14),
            .Text = "←",
            .Cursor = Cursors.Hand
        }
        btnAnnouncementsBack.FlatAppearance.BorderSize = 0
        btnAnnouncementsBack.FlatAppearance.MouseDownBackColor = AppTheme.HoverLight
        btnAnnouncementsBack.FlatAppearance.MouseOverBackColor = AppTheme.HoverLight

        lblAnnouncementsTitle = New Label() With {
            .AutoSize = True,
            .Location = New Point(62, 18),
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = AppTheme.TextDark,
            .Text = "Объявления"
        }

        btnAnnouncementAdd = New Button() With {
            .Size = New Size(36, 36),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.BluePrimary,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .Text = "+",
            .Cursor = Cursors.Hand,
            .Visible = False
        }
        btnAnnouncementAdd.FlatAppearance.BorderSize = 0
        btnAnnouncementAdd.FlatAppearance.MouseOverBackColor = AppTheme.BluePrimary
        btnAnnouncementAdd.FlatAppearance.MouseDownBackColor = AppTheme.BluePrimary

        pnlAnnouncementsHeader.Controls.Add(btnAnnouncementsBack)
        pnlAnnouncementsHeader.Controls.Add(lblAnnouncementsTitle)
        pnlAnnouncementsHeader.Controls.Add(btnAnnouncementAdd)
        AddHandler pnlAnnouncementsHeader.Resize,
            Sub()
                btnAnnouncementAdd.Location = New Point(
                    pnlAnnouncementsHeader.Width - btnAnnouncementAdd.Width - 12,
                    (pnlAnnouncementsHeader.Height - btnAnnouncementAdd.Height) \ 2
                )
            End Sub

        pnlAnnouncementsList = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(10),
            .BackColor = AppTheme.BackgroundLight
        }
        AddHandler pnlAnnouncementsList.SizeChanged, AddressOf AnnouncementsList_SizeChanged

        pnlAnnouncements.Controls.Add(pnlAnnouncementsList)
        pnlAnnouncements.Controls.Add(pnlAnnouncementsHeader)

        ' === Добавление всех зон на панель ===
        Controls.Add(pnlAnnouncements)
        Controls.Add(pnlChatArea)
        Controls.Add(pnlContactsList)

        ' === Обработчики событий ===
        AddHandler lstContacts.DrawItem, AddressOf lstContacts_DrawItem
        AddHandler lstContacts.DrawSubItem, AddressOf lstContacts_DrawSubItem
        AddHandler lstContacts.SelectedIndexChanged, AddressOf lstContacts_SelectedIndexChanged
        AddHandler txtSearch.Enter, AddressOf txtSearch_Enter
        AddHandler txtSearch.Leave, AddressOf txtSearch_Leave
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        AddHandler txtMessage.KeyDown, AddressOf txtMessage_KeyDown
        AddHandler txtMessage.TextChanged, AddressOf txtMessage_TextChanged
        AddHandler btnSend.Click, AddressOf btnSend_Click
        AddHandler btnBack.Click, AddressOf btnBack_Click
        AddHandler pnlMessages.Paint, AddressOf pnlMessages_Paint
        AddHandler btnAnnouncements.Click, AddressOf btnAnnouncements_Click
        AddHandler btnAnnouncementsBack.Click, AddressOf btnAnnouncementsBack_Click
        AddHandler btnAnnouncementAdd.Click, AddressOf btnAnnouncementAdd_Click

        ShowContacts()
    End Sub

    ''' <summary>
    ''' A WinForms Timer ticks on the UI thread, so TypingTimer_Tick can update labels directly.
    ''' </summary>
    Private Sub SetupTypingTimer()
        _typingTimer = New Timer With {.Interval = 2000}
        AddHandler _typingTimer.Tick, AddressOf TypingTimer_Tick
    End Sub

    ' === Методы перехода между экранами ===

    Public Sub ShowContacts()
        ' Hides the other views. SetChatEnabled(False) also disables the message input and hides
        ' pnlMessages.
        pnlChatArea.Visible = False
        pnlAnnouncements.Visible = False
        pnlContactsList.Visible = True
        SetChatEnabled(False)
    End Sub

    ''' <summary>
    ''' The order matters. SetChatEnabled(True) makes pnlMessages visible before ScrollToBottom
    ''' runs, because only a visible panel paints, and painting is what sets the scroll range that
    ''' ScrollToBottom clamps against.
    ''' </summary>
    Public Sub ShowChat()
        pnlContactsList.Visible = False
        pnlAnnouncements.Visible = False
        pnlChatArea.Visible = True

        SetChatEnabled(True)
        ScrollToBottom()
    End Sub

    ''' <summary>
    ''' Opening the view counts as reading the announcements, so the unread flag and the button
    ''' style are reset.
    ''' </summary>
    Public Sub ShowAnnouncements()
        pnlContactsList.Visible = False
        pnlChatArea.Visible = False
        pnlAnnouncements.Visible = True
        SetChatEnabled(False)
        SetAnnouncementsUnread(False)
    End Sub
    ''' <summary>
    ''' Searches the ListView items, not _contacts, so a contact hidden by the current search filter
    ''' is not found and nothing happens. Selecting the item raises SelectedIndexChanged, which
    ''' opens the chat and raises ContactSelected.
    ''' </summary>
    Public Sub SelectContactById(contactId As Integer)
        If lstContacts Is Nothing Then Return

        For Each item As ListViewItem In lstContacts.Items
            Dim contact = TryCast(item.Tag, ChatContact)
            If contact IsNot Nothing AndAlso contact.Id = contactId Then
                ' The chat open before stays selected otherwise, and the handler opens the first
                ' selected item.
                If Not item.Selected Then lstContacts.SelectedItems.Clear()
                ' This assignment is what raises lstContacts_SelectedIndexChanged; the remaining
                ' lines only bring the row into view and give the list focus.
                item.Selected = True
                item.Focused = True
                item.EnsureVisible()
                lstContacts.Select()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the list with the general chat first, followed by the supplied contacts. The
    ''' general chat's unread count is read before the list is cleared and copied to the new entry,
    ''' so a reload keeps it: 3 unread before SetContacts stays 3 after. Other contacts take
    ''' UnreadCount from the incoming objects.
    ''' </summary>
    Public Sub SetContacts(contacts As IEnumerable(Of ChatContact))
        Dim generalUnread = 0
        Dim existingGeneral = _contacts.FirstOrDefault(Function(c) c.Id = 0)
        If existingGeneral IsNot Nothing Then generalUnread = existingGeneral.UnreadCount

        ' The ListView is refilled unfiltered, even if search text is still in txtSearch. The
        ' filter is applied again only on the next TextChanged.
        _contacts.Clear()
        lstContacts.Items.Clear()

        Dim generalContact As New ChatContact() With {
            .Id = 0,
            .DisplayName = "Общий чат",
            .Username = "Общий чат",
            .Status = "Online",
            .StatusText = "Для всей компании",
            .IsOnline = True,
            .UnreadCount = generalUnread
        }
        _contacts.Add(generalContact)

        Dim generalItem As New ListViewItem(generalContact.ToString()) With {.Tag = generalContact}
        lstContacts.Items.Add(generalItem)

        ' Добавляем сотрудников, исключая текущего пользователя
        For Each contact In contacts
            ' Uses the current value of _currentUserId. While it is still 0, only incoming entries
            ' with Id 0 are skipped, which keeps the general chat unique.
            If contact.Id <> _currentUserId Then
                _contacts.Add(contact)
                Dim item As New ListViewItem(contact.ToString()) With {.Tag = contact}
                lstContacts.Items.Add(item)
            End If
        Next

        If lstContacts.Columns.Count > 0 Then
            ' Stretches the single column to the panel width so the owner-drawn row spans it;
            ' pnlContactsList_Resize repeats the same rule.
            lstContacts.Columns(0).Width = pnlContactsList.Width - 4
        End If
    End Sub

    ''' <summary>
    ''' Replaces all announcements and their cards. Passing Nothing or an empty sequence shows the
    ''' "Нет объявлений" placeholder.
    ''' </summary>
    Public Sub SetAnnouncements(items As IEnumerable(Of Announcement))
        _announcements.Clear()
        ' The old cards are disposed as they go, or their handles would stay behind.
        For Each oldCard In pnlAnnouncementsList.Controls.Cast(Of Control)().ToList()
            oldCard.Dispose()
        Next
        pnlAnnouncementsList.Controls.Clear()

        If items IsNot Nothing Then
            ' Newest first. Entries whose CreatedAt is Date.MinValue sort last.
            _announcements.AddRange(items.OrderByDescending(Function(a) a.CreatedAt))
        End If

        ' The placeholder is a Label, not a Panel, so AnnouncementsList_SizeChanged skips it.
        If _announcements.Count = 0 Then
            Dim lbl As New Label() With {
                .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .ForeColor = Color.Gray,
                .Font = New Font("Segoe UI", 9.5),
                .Text = "Нет объявлений",
                .Dock = DockStyle.Top,
                .Height = 40
            }
            pnlAnnouncementsList.Controls.Add(lbl)
            Return
        End If

        ' Subtracts the 10 px padding on each side, with 200 as the floor. A client width of 400
        ' gives 380-wide cards; a width of 150 gives 200.
        Dim cardWidth = Math.Max(200, pnlAnnouncementsList.ClientSize.Width - 20)
        ' Suspending layout makes the FlowLayoutPanel arrange the cards once, after all of them
        ' are added, instead of once per card.
        pnlAnnouncementsList.SuspendLayout()
        For Each ann In _announcements
            Dim card = CreateAnnouncementCard(ann, cardWidth)
            pnlAnnouncementsList.Controls.Add(card)
        Next
        pnlAnnouncementsList.ResumeLayout()

        ' New announcements arriving while the view is open count as already read.
        If pnlAnnouncements IsNot Nothing AndAlso pnlAnnouncements.Visible Then
            SetAnnouncementsUnread(False)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the column as wide as the panel so owner-drawn rows fill it after a resize.
    ''' </summary>
    Private Sub pnlContactsList_Resize(sender As Object, e As EventArgs) Handles pnlContactsList.Resize
        ' Подгоняем ширину колонки для заполнения всего пространства
        If lstContacts.Columns.Count > 0 Then
            lstContacts.Columns(0).Width = pnlContactsList.Width - 4
        End If
    End Sub

    ''' <summary>
    ''' Matches by Id and copies each field into the existing object instead of replacing it. That
    ''' keeps the same instance that ListView tags and _selectedContact may point to, so no item
    ''' needs rebuilding. An unknown Id is appended to both lists as-is, without the current-user
    ''' check or the search filter.
    ''' </summary>
    Public Sub UpdateContact(contact As ChatContact)
        Dim existing = _contacts.FirstOrDefault(Function(c) c.Id = contact.Id)
        If existing IsNot Nothing Then
            existing.IsOnline = contact.IsOnline
            existing.DisplayName = contact.DisplayName
            existing.Username = contact.Username
            existing.Extension = contact.Extension
            existing.Status = contact.Status
            existing.StatusText = contact.StatusText
            existing.UnreadCount = contact.UnreadCount
        Else
            _contacts.Add(contact)
            Dim item As New ListViewItem(contact.ToString()) With {.Tag = contact}
            lstContacts.Items.Add(item)
        End If

        ' The open chat's header is refreshed only when the updated contact is the one selected.
        If _selectedContact IsNot Nothing AndAlso _selectedContact.Id = contact.Id Then
            _selectedContact.IsOnline = contact.IsOnline
            UpdateChatHeader()
        End If

        ' Rows are drawn from the tagged contact, not from item.Text, so a repaint is enough to
        ' show the changed fields.
        lstContacts.Invalidate()
    End Sub

    ''' <summary>
    ''' Ids not in _contacts are ignored. Status is left unchanged, and GetStatusColor and
    ''' GetStatusLabel look at Status first, so the new IsOnline shows only when Status is blank or
    ''' not a recognised value.
    ''' </summary>
    Public Sub SetUserOnline(userId As Integer, isOnline As Boolean)
        Dim existing = _contacts.FirstOrDefault(Function(c) c.Id = userId)
        If existing IsNot Nothing Then
            existing.IsOnline = isOnline

            If _selectedContact IsNot Nothing AndAlso _selectedContact.Id = userId Then
                _selectedContact.IsOnline = isOnline
                UpdateChatHeader()
            End If

            lstContacts.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Increments regardless of which chat is open. The count goes back to 0 only when the contact
    ''' is selected in the list.
    ''' </summary>
    Public Sub IncrementUnreadCount(contactId As Integer)
        Dim contact = _contacts.FirstOrDefault(Function(c) c.Id = contactId)
        If contact IsNot Nothing Then
            contact.UnreadCount += 1
            lstContacts.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' A blank status leaves IsOnline as it was. Any other value except "offline" and "unavailable"
    ''' counts as online, compared after trimming and lowercasing: "Busy" gives True and " Offline "
    ''' gives False.
    ''' </summary>
    Public Sub UpdateContactStatus(contactId As Integer, status As String, statusText As String)
        Dim contact = _contacts.FirstOrDefault(Function(c) c.Id = contactId)
        If contact IsNot Nothing Then
            contact.Status = status
            contact.StatusText = statusText

            ' Обновляем IsOnline на основе статуса
            If Not String.IsNullOrWhiteSpace(status) Then
                Dim s = status.Trim().ToLowerInvariant()
                contact.IsOnline = (s <> "offline" AndAlso s <> "unavailable")
            End If

            If _selectedContact IsNot Nothing AndAlso _selectedContact.Id = contactId Then
                _selectedContact.Status = contact.Status
                _selectedContact.StatusText = contact.StatusText
                _selectedContact.IsOnline = contact.IsOnline
                UpdateChatHeader()
            End If

            lstContacts.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Sums only positive counts across _contacts, the general chat included.
    ''' </summary>
    Public Function GetTotalUnreadCount() As Integer
        Dim total = 0
        For Each contact In _contacts
            If contact IsNot Nothing AndAlso contact.UnreadCount > 0 Then
                total += contact.UnreadCount
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Marks only outgoing, still-unread messages addressed to contactId, then repaints so their
    ''' single check mark becomes a double one. The panel is repainted only if at least one message
    ''' changed.
    ''' </summary>
    Public Sub MarkMessagesRead(contactId As Integer)
        Dim changed = False
        For Each msg In _messages
            If msg.IsOutgoing AndAlso msg.RecipientId = contactId AndAlso Not msg.IsRead Then
                msg.IsRead = True
                changed = True
            End If
        Next

        If changed Then
            RefreshMessages()
        End If
    End Sub

    ''' <summary>
    ''' Sorts by Timestamp ascending, recomputes IsOutgoing for every message, repaints and scrolls
    ''' to the newest message.
    ''' </summary>
    Public Sub SetMessages(messages As IEnumerable(Of ChatMessage))
        _messages.Clear()
        _messages.AddRange(messages.OrderBy(Function(m) m.Timestamp))

        For Each msg In _messages
            ' Any IsOutgoing value supplied by the caller is overwritten.
            msg.IsOutgoing = (msg.SenderId = _currentUserId)
        Next

        RefreshMessages()
        ScrollToBottom()
    End Sub

    ''' <summary>
    ''' Appended without sorting and without checking which conversation it belongs to, so any
    ''' message passed here is drawn in the current chat.
    ''' </summary>
    Public Sub AddMessage(message As ChatMessage)
        message.IsOutgoing = (message.SenderId = _currentUserId)
        _messages.Add(message)

        RefreshMessages()
        ScrollToBottom()
    End Sub

    ''' <summary>
    ''' Ignored unless userId is the open contact. Any later UpdateChatHeader call, including the
    ''' one from the timer tick or a status update, replaces the "печатает..." text.
    ''' </summary>
    Public Sub ShowTyping(userId As Integer)
        If _selectedContact IsNot Nothing AndAlso _selectedContact.Id = userId Then
            lblOnlineStatus.Text = "печатает..."
            lblOnlineStatus.ForeColor = AppTheme.BluePrimary
            LayoutChatHeader()

            _typingTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Empties all data and the UI bound to it. Only the announcements view is hidden; if the chat
    ''' view was showing, it stays visible with input disabled and messages hidden.
    ''' </summary>
    Public Sub Clear()
        _contacts.Clear()
        _messages.Clear()
        _announcements.Clear()
        lstContacts.Items.Clear()
        pnlAnnouncementsList.Controls.Clear()
        _selectedContact = Nothing
        SetChatEnabled(False)
        UpdateChatHeader()
        RefreshMessages()
        pnlAnnouncements.Visible = False
    End Sub

    ''' <summary>
    ''' Also hides pnlMessages, so the message area is shown only in the chat view.
    ''' </summary>
    Private Sub SetChatEnabled(enabled As Boolean)
        txtMessage.Enabled = enabled
        btnSend.Enabled = enabled
        pnlMessages.Visible = enabled
    End Sub

    ''' <summary>
    ''' Red with white text when there are unread announcements, otherwise the normal light style.
    ''' </summary>
    Private Sub UpdateAnnouncementsButtonStyle()
        If btnAnnouncements Is Nothing Then Return
        If _hasUnreadAnnouncements Then
            btnAnnouncements.BackColor = AppTheme.RedDanger ' Красный
            btnAnnouncements.ForeColor = Color.White
        Else
            btnAnnouncements.BackColor = AppTheme.HoverLight
            btnAnnouncements.ForeColor = AppTheme.BluePrimary
        End If
    End Sub

    ''' <summary>
    ''' Prefers Body and falls back to Text when Body is blank. It never returns Nothing.
    ''' </summary>
    Private Function GetAnnouncementBody(ann As Announcement) As String
        If ann Is Nothing Then Return ""
        Dim body = If(Not String.IsNullOrWhiteSpace(ann.Body), ann.Body, ann.Text)
        Return If(body, "")
    End Function

    ''' <summary>
    ''' Returns the text unchanged if it fits in maxLines wrapped lines at maxWidth. Otherwise it
    ''' binary-searches for the longest prefix that, trimmed and followed by "...", still fits. With
    ''' a line height of 15 and maxLines 3, the limit is 45, and a body measuring 60 tall is cut.
    ''' </summary>
    Private Function TruncateText(text As String, font As Font, maxWidth As Integer, maxLines As Integer) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        ' "Ag" has both an ascender and a descender, so its height is a full line height for the
        ' font.
        Dim oneLineHeight = TextRenderer.MeasureText("Ag", font).Height
        Dim maxHeight = Math.Max(oneLineHeight, oneLineHeight * Math.Max(1, maxLines))
        Dim flags = TextFormatFlags.WordBreak
        Dim fullSize = TextRenderer.MeasureText(text, font, New Size(maxWidth, Integer.MaxValue), flags)

        ' Fast path: most bodies fit and need no search.
        If fullSize.Height <= maxHeight Then Return text

        Dim low = 0
        Dim high = text.Length
        Dim best = ""

        ' The search assumes a longer prefix never measures shorter. mid is a prefix length from 0
        ' to text.Length; a candidate that fits moves low up, and one that doesn't moves high
        ' down.
        While low <= high
            Dim mid = (low + high) \ 2
            Dim candidate = text.Substring(0, mid).TrimEnd() & "..."
            Dim size = TextRenderer.MeasureText(candidate, font, New Size(maxWidth, Integer.MaxValue), flags)

            If size.Height <= maxHeight Then
                best = candidate
                low = mid + 1
            Else
                high = mid - 1
            End If
        End While

        ' best stays empty only if even "..." alone exceeds the height limit. The first 30
        ' characters are then returned without checking their height.
        If String.IsNullOrWhiteSpace(best) Then
            Return text.Substring(0, Math.Min(30, text.Length)).TrimEnd() & "..."
        End If

        Return best
    End Function

    ''' <summary>
    ''' Ids of 0 or less give an empty string, so no sender prefix is drawn. Ids not in _contacts
    ''' give "#" plus the number, so sender 42 shows as "#42: text".
    ''' </summary>
    Private Function GetSenderDisplayName(senderId As Integer) As String
        If senderId <= 0 Then Return ""
        Dim contact = _contacts.FirstOrDefault(Function(c) c.Id = senderId)
        Return If(contact IsNot Nothing, contact.ToString(), $"#{senderId}")
    End Function

    ''' <summary>
    ''' A bordered card holding a two-column table. The title and an optional badge share row 0; the
    ''' body and the meta line span both columns in rows 1 and 2. The Tag keeps the announcement and
    ''' its body label so AnnouncementsList_SizeChanged can re-truncate the body.
    ''' </summary>
    Private Function CreateAnnouncementCard(ann As Announcement, cardWidth As Integer) As Panel
        Dim card As New Panel() With {
            .Width = cardWidth,
            .BackColor = Color.White,
            .Padding = New Padding(12),
            .Margin = New Padding(0, 0, 0, 10),
            .BorderStyle = BorderStyle.FixedSingle,
            .Cursor = Cursors.Hand
        }

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 3
        }
        ' The first column takes the remaining width and the second fits the badge, pushing the
        ' badge to the right edge.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim title As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 10.5, FontStyle.Bold),
            .ForeColor = AppTheme.TextDark,
            .Text = ann.Title
        }

        Dim importanceLabel As Label = Nothing
        ' Importance is trimmed and lowercased. Only "high" and "critical" get a badge: red with
        ' white text for critical, yellow with dark text for high, both with the same caption.
        Dim importance = (If(ann.Importance, "")).Trim().ToLowerInvariant()

        If importance = "high" OrElse importance = "critical" Then
            Dim badgeBg = If(importance = "critical", Color.FromArgb(220, 53, 69), Color.FromArgb(255, 193, 7))
            Dim badgeFore = If(importance = "critical", Color.White, Color.FromArgb(90, 70, 0))

            importanceLabel = New Label() With {
                .AutoSize = True,
                .BackColor = badgeBg,
                .ForeColor = badgeFore,
                .Font = New Font("Segoe UI", 8, FontStyle.Bold),
                .Text = "Важно",
                .Padding = New Padding(6, 2, 6, 2),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            }
        End If

        Dim bodyText = GetAnnouncementBody(ann)
        Dim bodyFont = New Font("Segoe UI", 9)
        ' 24 is the card's 12 px padding on each side. Callers pass cardWidth of at least 200, so
        ' cardWidth - 24 is at least 176 and the floor of 100 does not change it for them.
        Dim truncatedBody = TruncateText(bodyText, bodyFont, Math.Max(100, cardWidth - 24), 3)

        Dim body As New Label() With {
            .AutoSize = True,
            .Font = bodyFont,
            .ForeColor = Color.DimGray,
            .Text = truncatedBody,
            .MaximumSize = New Size(cardWidth - 24, 0)
        }

        ' Holds the author name, the time, or both joined by " • ". A CreatedAt of Date.MinValue
        ' means no time is shown.
        Dim metaText = ann.AuthorName
        If ann.CreatedAt <> Date.MinValue Then
            ' CreatedAt is formatted as stored; no time zone conversion happens here.
            Dim localTime = ann.CreatedAt.ToString("dd.MM.yyyy HH:mm")
            metaText = If(String.IsNullOrWhiteSpace(metaText), localTime, $"{metaText} • {localTime}")
        End If

        Dim meta As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8),
            .ForeColor = Color.Gray,
            .Text = metaText
        }

        layout.Controls.Add(title, 0, 0)
        If importanceLabel IsNot Nothing Then
            layout.Controls.Add(importanceLabel, 1, 0)
        End If
        layout.Controls.Add(body, 0, 1)
        layout.SetColumnSpan(body, 2)
        layout.Controls.Add(meta, 0, 2)
        layout.SetColumnSpan(meta, 2)

        card.Controls.Add(layout)
        ' AnnouncementsList_SizeChanged reads this Tag to re-truncate the body when the width
        ' changes.
        card.Tag = New AnnouncementCardTag() With {
            .Announcement = ann,
            .BodyLabel = body
        }

        ' In WinForms a click on a child control does not reach its parent, so every child gets
        ' the same handler to make the whole card clickable.
        AddHandler card.Click, Sub() ShowAnnouncementDetails(ann)
        AddHandler layout.Click, Sub() ShowAnnouncementDetails(ann)
        AddHandler title.Click, Sub() ShowAnnouncementDetails(ann)
        If importanceLabel IsNot Nothing Then
            AddHandler importanceLabel.Click, Sub() ShowAnnouncementDetails(ann)
        End If
        AddHandler body.Click, Sub() ShowAnnouncementDetails(ann)
        AddHandler meta.Click, Sub() ShowAnnouncementDetails(ann)

        Return card
    End Function

    ''' <summary>
    ''' Links a card to its announcement and to the body label that resizing must re-truncate.
    ''' </summary>
    Private Class AnnouncementCardTag
        Public Property Announcement As Announcement
        Public Property BodyLabel As Label
    End Class

    ''' <summary>
    ''' Applies the same width formula as SetAnnouncements to every card and re-truncates each body
    ''' from the full text. Controls that are not Panels, such as the placeholder label, are
    ''' skipped.
    ''' </summary>
    Private Sub AnnouncementsList_SizeChanged(sender As Object, e As EventArgs)
        Dim cardWidth = Math.Max(200, pnlAnnouncementsList.ClientSize.Width - 20)
        For Each ctrl As Control In pnlAnnouncementsList.Controls
            Dim card = TryCast(ctrl, Panel)
            If card Is Nothing Then Continue For

            card.Width = cardWidth
            Dim tag = TryCast(card.Tag, AnnouncementCardTag)
            If tag Is Nothing OrElse tag.BodyLabel Is Nothing Then Continue For

            tag.BodyLabel.MaximumSize = New Size(cardWidth - 24, 0)
            Dim body = GetAnnouncementBody(tag.Announcement)
            tag.BodyLabel.Text = TruncateText(body, tag.BodyLabel.Font, Math.Max(100, cardWidth - 24), 3)
        Next
    End Sub

    ''' <summary>
    ''' Shows the full, untruncated body in a modal message box owned by the form, with author and
    ''' time lines appended when present.
    ''' </summary>
    Private Sub ShowAnnouncementDetails(ann As Announcement)
        If ann Is Nothing Then Return

        ' Falls back to fixed captions for a blank title or a blank body.
        Dim title = If(String.IsNullOrWhiteSpace(ann.Title), "Объявление", ann.Title)
        Dim body = GetAnnouncementBody(ann)
        If String.IsNullOrWhiteSpace(body) Then body = "(нет текста)"

        Dim meta = ""
        If Not String.IsNullOrWhiteSpace(ann.AuthorName) Then
            meta = $"Автор: {ann.AuthorName}"
        End If
        If ann.CreatedAt <> Date.MinValue Then
            Dim localTime = ann.CreatedAt.ToString("dd.MM.yyyy HH:mm")
            meta = If(String.IsNullOrWhiteSpace(meta), $"Дата: {localTime}", $"{meta}{Environment.NewLine}Дата: {localTime}")
        End If

        Dim text = body
        If Not String.IsNullOrWhiteSpace(meta) Then
            text &= $"{Environment.NewLine}{Environment.NewLine}{meta}"
        End If

        MessageBox.Show(FindForm(), text, title, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Uses the same GetStatusColor and GetStatusLabel as the list rows, so the header matches the
    ''' selected row. With no selection, the dot is hidden and a prompt is shown.
    ''' </summary>
    Private Sub UpdateChatHeader()
        If _selectedContact IsNot Nothing Then
            lblChatTitle.Text = _selectedContact.ToString()
            Dim statusColor = GetStatusColor(_selectedContact)
            pnlOnlineDot.BackColor = statusColor
            lblOnlineStatus.Text = GetStatusLabel(_selectedContact)
            lblOnlineStatus.ForeColor = statusColor
            pnlOnlineDot.Visible = True
        Else
            lblChatTitle.Text = "Выберите контакт"
            lblOnlineStatus.Text = ""
            pnlOnlineDot.Visible = False
        End If
        LayoutChatHeader()
    End Sub

    ''' <summary>
    ''' Only invalidates; the drawing itself happens in pnlMessages_Paint.
    ''' </summary>
    Private Sub RefreshMessages()
        pnlMessages.Invalidate()
    End Sub

    Private Sub pnlChatHeader_Resize(sender As Object, e As EventArgs)
        LayoutChatHeader()
    End Sub

    ''' <summary>
    ''' Centers the back button, then lays out the dot, title and status to its right. Labels get a
    ''' fixed width, so long names end in an ellipsis. If the header is too short for both lines, it
    ''' is made taller. That raises Resize and runs this method again; the second pass finds enough
    ''' height and changes nothing.
    ''' </summary>
    Private Sub LayoutChatHeader()
        ' Returns quietly if any header control has not been created yet.
        If pnlChatHeader Is Nothing OrElse lblChatTitle Is Nothing OrElse lblOnlineStatus Is Nothing OrElse pnlOnlineDot Is Nothing Then
            Return
        End If

        Dim leftPad = 12
        Dim rightPad = 12
        Dim smallGap = 8
        Dim textGap = 8
        Dim textLeft = leftPad

        If btnBack IsNot Nothing Then
            btnBack.Location = New Point(leftPad, (pnlChatHeader.Height - btnBack.Height) \ 2)
            textLeft = btnBack.Right + smallGap
        End If

        Dim dotWidth = pnlOnlineDot.Width
        ' Leaves room for the dot, the gap and the right padding, and never goes below 0.
        Dim textWidth = Math.Max(0, pnlChatHeader.Width - textLeft - rightPad - dotWidth - textGap)

        lblChatTitle.AutoEllipsis = True
        lblOnlineStatus.AutoEllipsis = True
        ' AutoSize has to be off for the fixed width to hold and for AutoEllipsis to take effect.
        lblChatTitle.AutoSize = False
        lblOnlineStatus.AutoSize = False
        Dim titleHeight = TextRenderer.MeasureText("Ag", lblChatTitle.Font).Height + 2
        Dim statusHeight = TextRenderer.MeasureText("Ag", lblOnlineStatus.Font).Height + 2
        lblChatTitle.Size = New Size(textWidth, titleHeight)
        lblOnlineStatus.Size = New Size(textWidth, statusHeight)

        ' Example: line heights of 21 and 15 give labels 23 and 17 tall, so textHeight is 42 and
        ' 58 px are needed. A 60 px header stays as it is, and centerY = (60 - 42) \ 2 = 9.
        Dim textHeight = lblChatTitle.Height + 2 + lblOnlineStatus.Height
        Dim topPad = 8
        Dim bottomPad = 8
        Dim neededHeight = textHeight + topPad + bottomPad
        ' The header only grows here; it is never made shorter.
        If pnlChatHeader.Height < neededHeight Then
            pnlChatHeader.Height = neededHeight
        End If

        ' Clamps the centered block so it keeps at least 8 px of padding above and below.
        Dim maxTop = pnlChatHeader.Height - bottomPad
        Dim centerY = (pnlChatHeader.Height - textHeight) \ 2
        If centerY < topPad Then centerY = topPad
        If centerY + textHeight > maxTop Then centerY = Math.Max(topPad, maxTop - textHeight)

        ' The dot sits left of the text and is vertically centered on the status line.
        Dim textX = textLeft + dotWidth + textGap
        lblChatTitle.Location = New Point(textX, centerY)
        lblOnlineStatus.Location = New Point(textX, lblChatTitle.Bottom + 2)
        pnlOnlineDot.Location = New Point(textLeft, lblOnlineStatus.Top + (lblOnlineStatus.Height - pnlOnlineDot.Height) \ 2)
    End Sub

    Private Sub ScrollToBottom()
        ' The scroll range is set by painting, so a pending repaint is done first. A value past
        ' the end is then clamped to the range of the current messages, so this scrolls to the
        ' bottom of it.
        pnlMessages.Update()
        pnlMessages.AutoScrollPosition = New Point(0, pnlMessages.DisplayRectangle.Height)
    End Sub

    ''' <summary>
    ''' All painting happens in DrawSubItem. With View.Details and a single column, that is called
    ''' once per row.
    ''' </summary>
    Private Sub lstContacts_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        e.DrawDefault = False
    End Sub

    Private Sub lstContacts_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        ' Items without a ChatContact tag fall back to default drawing.
        Dim contact = TryCast(e.Item.Tag, ChatContact)
        If contact Is Nothing Then
            e.DrawDefault = True
            Return
        End If

        Dim bgBrush As Brush
        Dim textColor As Color

        If e.Item.Selected Then
            ' A brush with alpha 20 gives a light blue tint behind the selected row.
            bgBrush = New SolidBrush(Color.FromArgb(20, AppTheme.BluePrimary))
            textColor = AppTheme.BluePrimary
        Else
            bgBrush = New SolidBrush(Color.White)
            textColor = AppTheme.TextDark
        End If

        Dim statusColor = GetStatusColor(contact)

        ' Фон
        e.Graphics.FillRectangle(bgBrush, e.Bounds)
        bgBrush.Dispose()

        ' Аватар (кружочек с инициалами)
        Dim avatarSize = 36
        ' A 36 px circle, 8 px from the left and centered in the 48 px row.
        Dim avatarRect = New Rectangle(e.Bounds.X + 8, e.Bounds.Y + (e.Bounds.Height - avatarSize) \ 2, avatarSize, avatarSize)
        Dim initials = GetInitials(contact.ToString())

        ' Градиент для аватара
        Using brush = New LinearGradientBrush(avatarRect, AppTheme.BlueLight, AppTheme.HoverDark, LinearGradientMode.ForwardDiagonal)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.FillEllipse(brush, avatarRect)
        End Using

        ' Инициалы на аватаре
        Using centerFormat As New StringFormat() With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center
        }, initialsFont As New Font("Segoe UI", 10, FontStyle.Bold), initialsBrush As New SolidBrush(AppTheme.BluePrimary)
            e.Graphics.DrawString(initials, initialsFont, initialsBrush, avatarRect, centerFormat)
        End Using

        ' Онлайн-точка статуса
        Dim statusSize = 10
        ' The status dot overlaps the avatar's lower-right corner by 8 px; the white outline
        ' separates it from the gradient.
        Dim statusRect = New Rectangle(avatarRect.Right - 8, avatarRect.Bottom - 8, statusSize, statusSize)
        Using statusBrush = New SolidBrush(statusColor)
            e.Graphics.FillEllipse(statusBrush, statusRect)
            e.Graphics.DrawEllipse(Pens.White, statusRect)
        End Using

        e.Graphics.SmoothingMode = SmoothingMode.Default

        Dim unreadText = ""
        Dim unreadWidth = 0
        Dim unreadHeight = 0
        Dim unreadGap = 0
        Dim badgeFont = New Font("Segoe UI", 8.5, FontStyle.Bold)
        If contact.UnreadCount > 0 Then
            ' Counts above 99 show as "99+". The 18 px minimum width and height make short numbers
            ' a circle: text 7 px wide gives 17, raised to 18.
            unreadText = If(contact.UnreadCount > 99, "99+", contact.UnreadCount.ToString())
            Dim badgeSize = TextRenderer.MeasureText(unreadText, badgeFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding)
            unreadWidth = Math.Max(18, badgeSize.Width + 10)
            unreadHeight = Math.Max(18, badgeSize.Height + 2)
            unreadGap = 8
        End If

        ' Reserves space for the badge on the right. Example: a 300 px row with no badge gives 300
        ' - 60 - 12 = 228 px for the text; an 18 px badge gives textStart 38 and 202 px.
        Dim textStart = 12 + If(unreadWidth > 0, unreadWidth + unreadGap, 0)
        Dim textWidth = Math.Max(40, e.Bounds.Width - 60 - textStart)
        Dim nameRect = New Rectangle(e.Bounds.X + 54, e.Bounds.Y + 8, textWidth, 20)
        Using nameFont As New Font("Segoe UI", 10, FontStyle.Bold)
            TextRenderer.DrawText(e.Graphics, contact.ToString(), nameFont, nameRect, textColor, TextFormatFlags.EndEllipsis)
        End Using
        Dim statusLabel = GetStatusLabel(contact)
        ' The general chat has no extension to show.
        If contact.Id <> 0 AndAlso Not String.IsNullOrWhiteSpace(contact.Extension) Then
            statusLabel &= $" • {contact.Extension}"
        End If
        Dim statusTextRect = New Rectangle(e.Bounds.X + 54, e.Bounds.Y + 28, textWidth, 18)
        Using statusFont As New Font("Segoe UI", 8.5)
            TextRenderer.DrawText(e.Graphics, statusLabel, statusFont, statusTextRect, statusColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
        End Using

        ' Бейдж непрочитанных сообщений (Telegram-style)
        If unreadWidth > 0 Then
            ' The badge is right-aligned, 12 px from the edge and 12 px from the top.
            Dim badgeX = e.Bounds.Right - unreadWidth - 12
            Dim badgeY = e.Bounds.Y + 12
            Dim badgeRect = New Rectangle(badgeX, badgeY, unreadWidth, unreadHeight)
            ' A radius of half the height turns the rectangle into a pill.
            Using path = GetRoundedRect(badgeRect, unreadHeight \ 2)
                Using bg = New SolidBrush(AppTheme.BluePrimary)
                    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                    e.Graphics.FillPath(bg, path)
                End Using
            End Using
            TextRenderer.DrawText(e.Graphics, unreadText, badgeFont, badgeRect, Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            e.Graphics.SmoothingMode = SmoothingMode.Default
        End If
        badgeFont.Dispose()

        ' Разделитель
        Using borderPen = New Pen(AppTheme.BorderLight)
            ' The divider starts at x + 54, under the text, and leaves the avatar column clear.
            e.Graphics.DrawLine(borderPen, e.Bounds.Left + 54, e.Bounds.Bottom - 1, e.Bounds.Right, e.Bounds.Bottom - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Takes the first letters of the first two words, or the first two characters of a single
    ''' word, in upper case. "Общий чат" gives "ОЧ", "admin" gives "AD", and a blank name gives "?".
    ''' </summary>
    Private Function GetInitials(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "?"
        Dim parts = name.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length >= 2 Then
            Return (parts(0)(0) & parts(1)(0)).ToUpper()
        End If
        Return name.Substring(0, Math.Min(2, name.Length)).ToUpper()
    End Function

    Private Function NormalizeStatus(statusValue As String) As String
        If String.IsNullOrWhiteSpace(statusValue) Then Return ""
        Return statusValue.Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' The general chat has a fixed label. Otherwise a non-blank StatusText wins, with "На паузе"
    ''' mapped to "Отошел". Failing that, Status is mapped through the Select Case, and an
    ''' unrecognised Status falls back to IsOnline.
    ''' </summary>
    Private Function GetStatusLabel(contact As ChatContact) As String
        If contact Is Nothing Then Return ""
        If contact.Id = 0 Then Return "Для всей компании"
        If Not String.IsNullOrWhiteSpace(contact.StatusText) Then
            Dim text = contact.StatusText.Trim()
            If text.Equals("На паузе", StringComparison.OrdinalIgnoreCase) Then
                Return "Отошел"
            End If
            Return text
        End If

        Select Case NormalizeStatus(contact.Status)
            Case "online"
                Return "Свободен"
            Case "busy"
                Return "Занят"
            Case "ringing"
                Return "Звонит"
            Case "paused"
                Return "Отошел"
            Case "offline", "unavailable"
                Return "Оффлайн"
            Case Else
                Return If(contact.IsOnline, "В сети", "Не в сети")
        End Select
    End Function

    ''' <summary>
    ''' Uses only Status, never StatusText, so the label and the color can come from different
    ''' fields. For example, StatusText "На паузе" with Status "online" gives the label "Отошел" in
    ''' green.
    ''' </summary>
    Private Function GetStatusColor(contact As ChatContact) As Color
        If contact Is Nothing Then Return AppTheme.OfflineDot
        If contact.Id = 0 Then Return AppTheme.BluePrimary

        Select Case NormalizeStatus(contact.Status)
            Case "online"
                Return AppTheme.GreenSuccess
            Case "busy"
                Return AppTheme.RedDanger
            Case "ringing"
                Return AppTheme.BluePrimary
            Case "paused"
                Return AppTheme.OrangeWarning
            Case "offline", "unavailable"
                Return AppTheme.OfflineDot
            Case Else
                Return If(contact.IsOnline, AppTheme.GreenSuccess, AppTheme.OfflineDot)
        End Select
    End Function

    ''' <summary>
    ''' Also fires when the selection is cleared; with no selected items nothing happens. The unread
    ''' count is reset, the chat view is shown, and ContactSelected is raised last.
    ''' </summary>
    Private Sub lstContacts_SelectedIndexChanged(sender As Object, e As EventArgs)
        If lstContacts.SelectedItems.Count > 0 Then
            _selectedContact = TryCast(lstContacts.SelectedItems(0).Tag, ChatContact)
            UpdateChatHeader()
            _selectedContact.UnreadCount = 0
            lstContacts.Invalidate()

            ShowChat()

            RaiseEvent ContactSelected(Me, _selectedContact)
        End If
    End Sub

    ''' <summary>
    ''' Emulates a placeholder. The literal "Поиск..." stands for empty text and is cleared when the
    ''' box gets focus.
    ''' </summary>
    Private Sub txtSearch_Enter(sender As Object, e As EventArgs)
        If txtSearch.Text = "Поиск..." Then
            txtSearch.Text = ""
            txtSearch.ForeColor = Color.Black
        End If
        txtSearch.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Puts the placeholder back only if the box was left blank. The resulting TextChanged is
    ''' ignored, so the list keeps its current filter.
    ''' </summary>
    Private Sub txtSearch_Leave(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtSearch.Text) Then
            txtSearch.Text = "Поиск..."
            txtSearch.ForeColor = Color.DimGray
        End If
        txtSearch.BackColor = AppTheme.HoverLight
    End Sub

    ''' <summary>
    ''' Rebuilds the ListView from _contacts. A name matches as a case-insensitive substring; an
    ''' extension matches as a plain substring of the lowercased filter. Empty text shows every
    ''' contact.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)
        If txtSearch.Text <> "Поиск..." Then
            Dim filter = txtSearch.Text.ToLower()
            lstContacts.BeginUpdate()
            lstContacts.Items.Clear()

            For Each contact In _contacts
                If String.IsNullOrEmpty(filter) OrElse
                   contact.ToString().ToLower().Contains(filter) OrElse
                   (contact.Extension IsNot Nothing AndAlso contact.Extension.Contains(filter)) Then

                    Dim item As New ListViewItem(contact.ToString()) With {.Tag = contact}
                    lstContacts.Items.Add(item)
                End If
            Next

            lstContacts.EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Enter sends, while Shift+Enter still inserts a new line. SuppressKeyPress keeps Enter from
    ''' adding a line break before the box is cleared.
    ''' </summary>
    Private Sub txtMessage_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso Not e.Shift Then
            e.SuppressKeyPress = True
            SendMessage()
        End If
    End Sub

    ''' <summary>
    ''' Raises TypingStarted at most once every three seconds. Keystrokes at 0 s, 1 s and 3.5 s
    ''' raise it at 0 s and 3.5 s.
    ''' </summary>
    Private Sub txtMessage_TextChanged(sender As Object, e As EventArgs)
        If _selectedContact IsNot Nothing Then
            If (DateTime.Now - _lastTypingSent).TotalSeconds > 3 Then
                _lastTypingSent = DateTime.Now
                RaiseEvent TypingStarted(Me, _selectedContact.Id)
            End If
        End If
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs)
        SendMessage()
    End Sub

    ''' <summary>
    ''' Shows the list first, then clears the selection. The SelectedIndexChanged this causes sees
    ''' no selected items and does nothing. _messages is kept until the next SetMessages or Clear.
    ''' </summary>
    Private Sub btnBack_Click(sender As Object, e As EventArgs)
        ShowContacts()

        If lstContacts.SelectedItems.Count > 0 Then
            lstContacts.SelectedItems.Clear()
        End If
        _selectedContact = Nothing

        RaiseEvent BackClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnAnnouncements_Click(sender As Object, e As EventArgs)
        RaiseEvent AnnouncementsRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns to the list without changing the contact selection.
    ''' </summary>
    Private Sub btnAnnouncementsBack_Click(sender As Object, e As EventArgs)
        ShowContacts()
    End Sub

    ''' <summary>
    ''' Checked again here as well as through the button's visibility.
    ''' </summary>
    Private Sub btnAnnouncementAdd_Click(sender As Object, e As EventArgs)
        If Not _canCreateAnnouncements Then Return
        RaiseEvent AnnouncementCreateRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Does nothing without a selected contact or with blank text. The trimmed text travels in the
    ''' event args, and the box is cleared after the handlers return, whatever they did.
    ''' </summary>
    Private Sub SendMessage()
        If _selectedContact Is Nothing Then Return

        Dim text = txtMessage.Text.Trim()
        If String.IsNullOrEmpty(text) Then Return

        RaiseEvent SendMessageRequested(Me, New SendMessageEventArgs(_selectedContact.Id, text))

        txtMessage.Clear()
    End Sub

    ''' <summary>
    ''' Single-shot: stopping the timer and rebuilding the header restores the normal status line
    ''' after "печатает...".
    ''' </summary>
    Private Sub TypingTimer_Tick(sender As Object, e As EventArgs)
        _typingTimer.Stop()
        UpdateChatHeader()
    End Sub

    Private Sub pnlMessages_Paint(sender As Object, e As PaintEventArgs)
        DrawMessages(e.Graphics)
    End Sub

    ''' <summary>
    ''' Lays messages out top to bottom in content coordinates starting at y = 20, offset by the
    ''' scroll position when drawing. A date separator is inserted whenever the day changes. Bubble
    ''' size comes from the measured text. After the loop, AutoScrollMinSize is set to the content
    ''' height, so the scroll range always reflects the last paint.
    ''' </summary>
    Private Sub DrawMessages(g As Graphics)
        ' With no messages, centered gray text is drawn using the panel's own Font.
        If _messages.Count = 0 Then
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
            Dim text = "Нет сообщений"
            Dim textSize = g.MeasureString(text, Font)
            g.DrawString(text, Font, Brushes.Gray, (pnlMessages.Width - textSize.Width) / 2, pnlMessages.Height / 2 - textSize.Height)
            Return
        End If

        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' AutoScrollPosition is negative when scrolled: after scrolling down 300 px, Y is -300, so
        ' content at y = 320 is drawn at 20.
        Dim scrollY = pnlMessages.AutoScrollPosition.Y
        Dim scrollX = pnlMessages.AutoScrollPosition.X

        Dim y = 20 ' Начальный отступ внутри контейнера (визуально смещено скроллом)
        Dim baseX = 20 ' Базовый отступ
        Dim totalWidth = Math.Max(0, pnlMessages.ClientSize.Width)
        Dim contentWidth = Math.Max(80, totalWidth - baseX * 2)
        ' Bubbles are at most 70% of the width, at least 140 px, but never wider than
        ' contentWidth. A 500 px width gives 350; a 150 px width gives min(140, 110) = 110.
        Dim maxBubbleWidth = Math.Min(Math.Max(140, CInt(totalWidth * 0.7)), contentWidth)

        Dim regularFont = New Font("Segoe UI", 10)
        Dim timeFont = New Font("Segoe UI", 7.5)

        Dim prevDate As Date = Date.MinValue
        ' Sender names are prefixed only in the general chat, and only on incoming messages.
        Dim showSender = (_selectedContact IsNot Nothing AndAlso _selectedContact.Id = 0)

        For Each msg In _messages
            ' Координаты текущего пузыря с учетом скролла
            Dim currentY = y + scrollY

            ' === Вставляем разделитель даты ===
            If msg.Timestamp.Date <> prevDate.Date Then
                ' prevDate starts at Date.MinValue, so the first message gets a separator. "d
                ' MMMM" uses the current culture's month names.
                Dim dateText = msg.Timestamp.ToString("d MMMM")
                Dim dateSize = g.MeasureString(dateText, timeFont)
                Dim datePosX = scrollX + (totalWidth - dateSize.Width) / 2

                Dim dateRect As New RectangleF(datePosX, currentY, dateSize.Width + 20, dateSize.Height + 4)

                Using dateBrush As New SolidBrush(Color.FromArgb(100, 220, 220, 220))
                    Using datePath = GetRoundedRect(Rectangle.Round(dateRect), 5)
                        g.FillPath(dateBrush, datePath)
                    End Using
                End Using

                g.DrawString(dateText, timeFont, Brushes.DimGray, dateRect.X + 10, dateRect.Y + 2)

                ' A separator takes 30 px; currentY is recomputed so the bubble is drawn below it.
                y += 30 ' Сдвигаем Y после даты
                prevDate = msg.Timestamp.Date
                currentY = y + scrollY ' Обновляем Y с учетом прокрутки для следующей обработки сообщения
            End If

            ' Форматируем текст сообщения (используем метод TextRenderer для точного расчета)
            Dim displayText = msg.Text
            If showSender AndAlso Not msg.IsOutgoing Then
                Dim senderName = GetSenderDisplayName(msg.SenderId)
                If Not String.IsNullOrWhiteSpace(senderName) Then
                    displayText = $"{senderName}: {msg.Text}"
                End If
            End If

            ' The text is measured at the bubble width minus 10 px of padding on each side, so it
            ' wraps inside the bubble.
            Dim textSizeInfo = TextRenderer.MeasureText(displayText, regularFont, New Size(maxBubbleWidth - 20, Integer.MaxValue), TextFormatFlags.WordBreak)

            ' Размеры пузыря по тексту
            Dim bubbleTextWidth = Math.Min(textSizeInfo.Width + 20, maxBubbleWidth) ' Ширина самого пузыря
            ' Text measuring 200 x 36 gives a bubble 220 x 56.
            Dim bubbleHeight = textSizeInfo.Height + 20 ' Высота пузыря

            Dim bubbleX As Integer

            ' Определяем позицию пузыря (сообщение от пользователя справа, от собеседника - слева)
            If msg.IsOutgoing Then
                ' Для исходящих сообщений (от пользователя)
                ' Сдвигаем вправо
                bubbleX = scrollX + Math.Max(baseX, totalWidth - bubbleTextWidth - baseX)
            Else
                ' Для входящих сообщений (от собеседника)
                ' Оставляем слева
                bubbleX = scrollX + baseX
            End If

            ' Outgoing bubbles are right-aligned but never start left of baseX; incoming bubbles
            ' start at baseX.
            Dim bubbleRect = New Rectangle(bubbleX, currentY, bubbleTextWidth, bubbleHeight)

            ' Задаем цвет пузыря (сообщение от пользователя - основной цвет, от собеседника - белый)
            Dim bubbleColor = If(msg.IsOutgoing, AppTheme.BluePrimary, Color.White)
            ' Задаем цвет текста (сообщение от пользователя - белый, от собеседника - черный)
            Dim textColor = If(msg.IsOutgoing, Color.White, Color.Black)

            ' Добавляем тень (только для сообщений от собеседника)
            If Not msg.IsOutgoing Then
                ' A translucent copy offset by 2 px acts as a shadow under incoming bubbles.
                Using shadowPath = GetRoundedRect(New Rectangle(bubbleX + 2, currentY + 2, bubbleTextWidth, bubbleHeight), 12)
                    Using shadowBrush = New SolidBrush(Color.FromArgb(20, 0, 0, 0))
                        g.FillPath(shadowBrush, shadowPath)
                    End Using
                End Using
            End If

            ' Рисуем пузырь сообщения с закругленными углами
            Using path = GetRoundedRect(bubbleRect, 12)
                Using br As New SolidBrush(bubbleColor)
                    g.FillPath(br, path)
                End Using

                ' Добавляем рамку (для сообщений от собеседника)
                If Not msg.IsOutgoing Then
                    Using pen As New Pen(AppTheme.BorderLight)
                        g.DrawPath(pen, path)
                    End Using
                End If
            End Using

            ' Рисуем текст сообщения (используем TextRenderer.DrawText для точного соответствия)
            Dim textRect As New Rectangle(bubbleX + 10, currentY + 10, bubbleTextWidth - 20, textSizeInfo.Height)
            ' Draws with the same TextRenderer flags and font as the measurement, so the wrapping
            ' matches the bubble size.
            TextRenderer.DrawText(g, displayText, regularFont, textRect, textColor, TextFormatFlags.WordBreak)

            ' Рисуем время сообщения рядом с пузырем
            Dim timeText = msg.Timestamp.ToString("HH:mm")
            Dim timeSize = TextRenderer.MeasureText(timeText, timeFont) ' Используем TextRenderer для размера, чтобы быть консистентным

            ' The time is bottom-aligned with the bubble: 5 px to the right of incoming bubbles, 5
            ' px to the left of outgoing ones.
            Dim timeX = bubbleX + bubbleTextWidth + 5
            Dim timeY = currentY + bubbleHeight - timeSize.Height ' Выравниваем время по низу пузыря

            ' Если сообщение от собеседника - время справа от пузыря. Если от пользователя - время слева.
            If msg.IsOutgoing Then
                ' Для исходящих - ставим время слева от пузыря
                timeX = bubbleX - timeSize.Width - 5
            End If

            TextRenderer.DrawText(g, timeText, timeFont, New Point(timeX, timeY), Color.Gray)

            ' Рисуем статус (галочки) для сообщений от пользователя (отправлено/прочитано)
            If msg.IsOutgoing Then
                ' Two check marks in blue mean IsRead; one gray mark means not yet read.
                Dim statusText = If(msg.IsRead, "✓✓", "✓") ' Двойная галочка - прочитано, одна - доставлено/отправлено
                Dim statusColor = If(msg.IsRead, AppTheme.BluePrimary, Color.Gray) ' Цвет галочки
                Dim statusSize = TextRenderer.MeasureText(statusText, timeFont)
                Dim statusX = timeX - statusSize.Width - 6 ' Позиционируем слева от времени
                ' Keeps the marks from going past the left margin when a wide outgoing bubble
                ' leaves little room.
                If statusX < scrollX + baseX Then statusX = scrollX + baseX ' Не выходим за левый край области
                TextRenderer.DrawText(g, statusText, timeFont, New Point(statusX, timeY), statusColor)
            End If

            ' Увеличиваем 'y' для следующего сообщения
            y += bubbleHeight + 15 ' Высота пузыря + отступ между сообщениями
        Next
        ' The fonts are created on every paint and disposed here.
        regularFont.Dispose()
        timeFont.Dispose()

        ' === Обновляем размер для скролла ===
        Dim totalHeight = y + 50 ' Учитываем нижний отступ
        ' Assigning AutoScrollMinSize makes the panel recalculate its scroll layout, so it is set
        ' only when the content height actually changed.
        If pnlMessages.AutoScrollMinSize.Height <> totalHeight Then
            pnlMessages.AutoScrollMinSize = New Size(0, totalHeight)
        End If
    End Sub

    ''' <summary>
    ''' Builds a closed path from four corner arcs of diameter 2 x radius, clockwise from the
    ''' top-left. Each caller wraps the returned path in a Using block.
    ''' </summary>
    Private Function GetRoundedRect(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d = radius * 2

        ' Верхний левый угол
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        ' Верхний правый угол
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        ' Нижний правый угол
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        ' Нижний левый угол
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)

        path.CloseFigure()
        Return path
    End Function

End Class
