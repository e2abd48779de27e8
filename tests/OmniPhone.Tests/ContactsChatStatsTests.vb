Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Reflection
Imports OmniPhone.Chat

''' <summary>
''' Jobs 31-36 (phonebook), 43-48 (chat and announcements) and 50-51 (stats and pie), driven through
''' the main form. The other operator is the program's own ChatService and ChatWebSocketClient.
''' </summary>
<Collection("UI")>
Public Class ContactsChatStatsTests
    ''' <summary>
    ''' Collection fixture shared by every test in the "UI" collection; the tests use its Url, pass
    ''' it to SignIn and scan its Output text for call and socket lines.
    ''' </summary>
    Private ReadOnly _server As ServerFixture

    Public Sub New(server As ServerFixture)
        _server = server
    End Sub

    ' ---- helpers ----

    ''' <summary>Runs an async call off the UI thread while the message loop keeps pumping.</summary>
    Private Shared Function Await_(Of T)(work As Func(Of Task(Of T))) As T
        ' Task.Run moves the async call to a pool thread, so it never needs the UI thread to
        ' finish, while PumpUntil keeps the message loop running for any form handlers the call
        ' triggers.
        Dim job = Task.Run(work)
        PumpUntil(Function() job.IsCompleted, "background call")
        ' Result is read only after IsCompleted, so it does not block; a faulted task rethrows
        ' here wrapped in an AggregateException.
        Return job.Result
    End Function

    ''' <summary>The other operator: signed in over HTTP and connected to the chat socket.</summary>
    Private Class Peer
        ''' <summary>
        ''' The peer's HTTP session handles login, call control and announcements; its BaseUrl and
        ''' SessionToken are what the socket connects with.
        ''' </summary>
        Public ReadOnly Service As New ChatService()
        Public ReadOnly Socket As New ChatWebSocketClient()
        ''' <summary>
        ''' Each queue collects one socket event. The handlers may run on a thread other than the
        ''' test's, so concurrent queues let the pumping test thread read them safely.
        ''' </summary>
        Public ReadOnly Messages As New ConcurrentQueue(Of ChatMessage)
        ''' <summary>
        ''' Reads and Typing hold the id carried by each event; the tests wait for id 1, the id that
        ''' op1's messages are sent to and that op1's sender id shows.
        ''' </summary>
        Public ReadOnly Reads As New ConcurrentQueue(Of Integer)
        Public ReadOnly Typing As New ConcurrentQueue(Of Integer)
        Public ReadOnly Drops As New ConcurrentQueue(Of String)

        ''' <summary>
        ''' Handlers are attached before connecting so no event that arrives right after
        ''' ConnectAsync is lost. Login must succeed first, because ConnectAsync uses the session
        ''' token it yields.
        ''' </summary>
        Public Sub New(url As String, user As String, password As String)
            AddHandler Socket.MessageReceived, Sub(s, m) Messages.Enqueue(m)
            AddHandler Socket.ReadReceived, Sub(s, id) Reads.Enqueue(id)
            AddHandler Socket.TypingReceived, Sub(s, id) Typing.Enqueue(id)
            AddHandler Socket.Disconnected, Sub(s, reason) Drops.Enqueue(reason)
            Service.Initialize(url)
            Assert.True(Await_(Function() Service.LoginAsync(user, password)).Success)
            Assert.True(Await_(Function() Socket.ConnectAsync(Service.BaseUrl, Service.SessionToken)))
        End Sub

        ''' <summary>
        ''' DisconnectAsync returns a plain Task, so it is wrapped in a lambda returning True to fit
        ''' Await_, which needs Func(Of Task(Of T)); the tests use the same pattern for other
        ''' plain-Task calls.
        ''' </summary>
        Public Sub Close()
            Await_(Async Function()
                       Await Socket.DisconnectAsync()
                       Return True
                   End Function)
        End Sub
    End Class

    ''' <summary>Runs action on the first visible open form that matches, once it shows.</summary>
    Private Shared Sub OnForm(match As Func(Of Form, Boolean), action As Action(Of Form))
        ' A WinForms Timer ticks on the UI thread from the message loop, including the nested loop
        ' of ShowDialog or MessageBox.Show, so it can act on a modal form opened by a click after
        ' OnForm returns. It polls every 50 ms.
        Dim timer As New Timer With {.Interval = 50}
        Dim tick As EventHandler = Sub(sender, e)
                                       Dim found = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso match(f))
                                       If found Is Nothing Then Return
                                       ' The timer is stopped before the action runs, so the
                                       ' action runs exactly once even if it opens another form or
                                       ' pumps messages.
                                       timer.Stop()
                                       timer.Dispose()
                                       action(found)
                                   End Sub
        AddHandler timer.Tick, tick
        timer.Start()
    End Sub

    ''' <summary>Answers the next message box with the given button and returns its text.</summary>
    Private Shared Function OnMessageBox(button As String) As Func(Of String)
        ' shown stays Nothing until the box appears. Callers either poll the returned function or
        ' read it after the click that blocked on the box.
        Dim shown As String = Nothing
        ' The box is matched by its type name, not by its title or text.
        OnForm(Function(f) f.GetType().Name.Contains("MessageBox"),
               Sub(box)
                   ' Every string instance field of the box is joined with "|", so the message
                   ' text is captured without knowing which field holds it; the tests therefore
                   ' check it with Contains.
                   Dim fields = box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
                   shown = String.Join("|", fields.Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(box))))
                   ' Captions are compared with "&" removed, so a mnemonic caption such as "&Yes"
                   ' matches "Yes"; First throws if no button has that caption.
                   AllControls(box).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button).PerformClick()
               End Sub)
        ' A closure is returned instead of the text because the text is set later, on a timer
        ' tick.
        Return Function() shown
    End Function

    Private Shared Function AllControls(root As Control) As IEnumerable(Of Control)
        ' Depth-first: each child is followed by all of its descendants. The root itself is not
        ' included.
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Returns a shown Form1 that is already signed in as the given user; callers dispose it with
    ''' Using.
    ''' </summary>
    Private Shared Function SignedIn(user As String, password As String, server As ServerFixture) As Form1
        Dim form As New Form1()
        form.Show()
        SignIn(form, server, user, password)
        Return form
    End Function

    Private Shared Sub OpenContacts(form As Form1)
        ' The nav click starts the load, and the wait needs at least one row, so an empty
        ' phonebook would make this wait fail.
        form.btnNavContacts.PerformClick()
        PumpUntil(Function() form.lstContacts.Items.Count > 0, "phonebook loaded")
    End Sub

    Private Shared Function Row(form As Form1, name As String) As ListViewItem
        ' Matches the first column's text exactly and returns Nothing when there is no match; the
        ' tests poll on this to see rows added, renamed and removed.
        Return form.lstContacts.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(i) i.Text = name)
    End Function

    ''' <summary>Clicks one of a row's icons: 0 call, 1 edit, 2 delete (ContactIconType).</summary>
    Private Shared Sub ClickIcon(form As Form1, item As ListViewItem, icon As Integer)
        ' The enum is a private nested type of Form1, so it is found by reflection and the integer
        ' is converted to it; 0, 1 and 2 follow the order in the summary.
        Dim kind = [Enum].ToObject(GetType(Form1).GetNestedType("ContactIconType", BindingFlags.NonPublic), icon)
        ' Asks the form for the icon's own rectangle, so the click lands on the icon whatever the
        ' column widths. For example, bounds (300, 20, 16, 16) give a centre of (308, 28).
        Dim bounds = CType(Invoke(form, "GetContactIconBounds", item, kind), Rectangle)
        Dim center As New Point(bounds.X + bounds.Width \ 2, bounds.Y + bounds.Height \ 2)
        ' The mouse-up handler is called directly with that point, so the form's own hit testing
        ' decides which icon was clicked.
        Invoke(form, "Contacts_MouseUp", form.lstContacts, New MouseEventArgs(MouseButtons.Left, 1, center.X, center.Y, 0))
    End Sub

    Private Shared Sub FillContact(name As String, mobile As String)
        ' Must be called before the click that opens the dialog: the dialog is modal, so the click
        ' blocks, and the timer fills and saves it from inside that click.
        OnDialog(Of ContactEditForm)(Sub(dialog)
                                         Peek(Of TextBox)(dialog, "_txtName").Text = name
                                         Peek(Of TextBox)(dialog, "_txtMobile").Text = mobile
                                         Peek(Of Button)(dialog, "_btnSave").PerformClick()
                                     End Sub)
    End Sub

    Private Shared Function ChatContactOf(form As Form1, id As Integer) As ChatContact
        Dim panel = Peek(Of ChatPanel)(form, "_chatPanel")
        ' Reads the panel's private contact list and returns Nothing until that id has been
        ' loaded.
        Return Peek(Of BindingList(Of ChatContact))(panel, "_contacts").FirstOrDefault(Function(c) c.Id = id)
    End Function

    ' ---- D. Phonebook ----

    <Fact>
    Public Sub PhonebookLoadsFromServerAndSearchFilters()
        Using form = SignedIn("op1", "op1pass", _server)
            OpenContacts(form)
            ' The form's own ChatService is used to read the server's phonebook, so the row count
            ' is compared with the server's count, not a fixed number.
            Dim onServer = Await_(Function() Peek(Of ChatService)(form, "_chatService").GetPhonebookContactsAsync())
            PumpUntil(Function() form.lstContacts.Items.Count = onServer.Count, "all contacts listed")
            ' The first row is not hidden under the search bar.
            Dim bar = Peek(Of Button)(form, "_contactsAddButton")
            ' The bar's bottom edge is converted from its parent's coordinates to screen
            ' coordinates and then into the contacts panel's, so it can be compared with the
            ' list's Top in the same space.
            Dim barBottom = form.pnlViewContacts.PointToClient(bar.Parent.PointToScreen(New Point(0, bar.Bottom))).Y
            Assert.True(form.lstContacts.Top >= barBottom, $"list top {form.lstContacts.Top} under bar bottom {barBottom}")

            ' Setting Text filters at once, with no pump needed; a digit fragment matches a phone
            ' number and leaves exactly one row.
            form.txtContactsSearch.Text = "7495"
            Assert.Equal({"Бухгалтерия"}, form.lstContacts.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
            ' The box's hint text counts as no filter, so every server contact is listed again.
            form.txtContactsSearch.Text = "Найти"
            Assert.Equal(onServer.Count, form.lstContacts.Items.Count)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub AddEditDeleteContactRoundTrip()
        Using form = SignedIn("op1", "op1pass", _server)
            OpenContacts(form)
            Dim service = Peek(Of ChatService)(form, "_chatService")
            ' A lambda, so each call re-reads the server and every assertion sees the server's
            ' current state.
            Dim serverNames = Function() Await_(Function() service.GetPhonebookContactsAsync()).Select(Function(c) c.Name).ToList()

            ' FillContact is queued before the add click because the modal dialog opens inside
            ' PerformClick.
            FillContact("Тест Добавлен", "901000777")
            Peek(Of Button)(form, "_contactsAddButton").PerformClick()
            ' Saving goes to the server asynchronously, so the row appears only after the round
            ' trip.
            PumpUntil(Function() Row(form, "Тест Добавлен") IsNot Nothing, "added row")
            Assert.Contains("Тест Добавлен", serverNames())
            ' The row's Tag is the PhonebookContact; a positive Id shows it carries the id the
            ' server returned.
            Assert.True(CType(Row(form, "Тест Добавлен").Tag, PhonebookContact).Id > 0)

            FillContact("Тест Изменён", "901000778")
            ' Icon 1 is edit; the FillContact queued above answers the edit dialog that this click
            ' opens.
            ClickIcon(form, Row(form, "Тест Добавлен"), 1)
            PumpUntil(Function() Row(form, "Тест Изменён") IsNot Nothing, "edited row")
            Assert.Contains("Тест Изменён", serverNames())
            ' The old name is gone from the server, so an edit replaces the record rather than
            ' adding a second one.
            Assert.DoesNotContain("Тест Добавлен", serverNames())

            ' No keeps it, Yes deletes it.
            Dim asked = OnMessageBox("No")
            ' The delete icon asks for confirmation and the box is answered No; ClickIcon returns
            ' only after the box closes, so asked() already holds its text.
            ClickIcon(form, Row(form, "Тест Изменён"), 2)
            Assert.Contains("Удалить контакт?", asked())
            ' Answering No leaves the row in place.
            Assert.NotNull(Row(form, "Тест Изменён"))
            ' The second confirmation is answered Yes. The delete is asynchronous, so the test
            ' waits for the row to disappear.
            OnMessageBox("Yes")
            ClickIcon(form, Row(form, "Тест Изменён"), 2)
            PumpUntil(Function() Row(form, "Тест Изменён") Is Nothing, "deleted row")
            Assert.DoesNotContain("Тест Изменён", serverNames())
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub ContactEditFormRefusesEmptyNameAndNoNumber()
        ' The dialog is shown with no parent form. Its handler is registered before ShowDialog and
        ' runs inside the dialog's own modal loop.
        Using dialog As New ContactEditForm()
            Dim result As DialogResult = DialogResult.None
            Dim first As Func(Of String) = Nothing
            Dim second As Func(Of String) = Nothing
            OnDialog(Of ContactEditForm)(Sub(d)
                                             ' First attempt: a number but no name. The OK answer
                                             ' is queued before Save is clicked, because Save
                                             ' blocks on the message box.
                                             Peek(Of TextBox)(d, "_txtMobile").Text = "901000001"
                                             first = OnMessageBox("OK")
                                             Peek(Of Button)(d, "_btnSave").PerformClick()
                                             Peek(Of TextBox)(d, "_txtName").Text = "Имя"
                                             ' Second attempt: a number of spaces only counts as
                                             ' no number, so blanks are trimmed before the check.
                                             Peek(Of TextBox)(d, "_txtMobile").Text = "  "
                                             second = OnMessageBox("OK")
                                             Peek(Of Button)(d, "_btnSave").PerformClick()
                                             ' After both refusals the dialog is still open, so
                                             ' Save did not close it.
                                             Assert.True(d.Visible)
                                             ' Closing with Close gives a result other than OK,
                                             ' which is checked after ShowDialog returns.
                                             d.Close()
                                         End Sub)
            result = dialog.ShowDialog()
            Assert.NotEqual(DialogResult.OK, result)
            Assert.Contains("Введите имя контакта.", first())
            Assert.Contains("Введите хотя бы один номер.", second())
        End Using
    End Sub

    <Fact>
    Public Sub EditOfContactGoneOnServerShowsServerMessage()
        Using form = SignedIn("op1", "op1pass", _server)
            OpenContacts(form)
            Dim service = Peek(Of ChatService)(form, "_chatService")
            ' The contact is created directly on the server, outside the form, and the list is
            ' then reloaded to show it.
            Dim gone = Await_(Function() service.CreatePhonebookContactAsync(New PhonebookContact With {.Name = "Временный", .Mobile = "901000999"}))
            Invoke(form, "LoadContactsFromServerAsync", True)
            PumpUntil(Function() Row(form, "Временный") IsNot Nothing, "row listed")
            ' The contact is then deleted on the server behind the form's back, so the listed row
            ' is stale.
            Await_(Function() service.DeletePhonebookContactAsync(gone.Contact.Id))

            ' The edit dialog is filled and saved as usual; the server refuses because the id no
            ' longer exists.
            FillContact("Временный 2", "901000999")
            ' Both timers poll at once. The edit dialog does not match "MessageBox", so the box
            ' handler waits for the warning that follows the save.
            Dim shown = OnMessageBox("OK")
            ClickIcon(form, Row(form, "Временный"), 1)
            ' The warning comes after an asynchronous server round trip, so it is polled instead
            ' of read at once.
            PumpUntil(Function() shown() IsNot Nothing, "warning shown")
            Assert.Contains("Контакт не найден", shown())
            ' A failed edit leaves the old row unchanged.
            Assert.NotNull(Row(form, "Временный"))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub PhoneIconCallsAndDoubleClickFillsDialBox()
        Using form = SignedIn("op1", "op1pass", _server)
            ' Waits until the form reports registration, so the call placed later can reach the
            ' PBX.
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            OpenContacts(form)
            Dim item = Row(form, "Склад")
            item.Selected = True
            ' With the row selected, the double-click handler is called directly; it copies the
            ' row's number into the dial box and switches to the Calls view.
            Invoke(form, "lstContacts_DoubleClick", form.lstContacts, EventArgs.Empty)
            Assert.Equal("202", form.txtNumber.Text)
            ' _currentView is read as Object and compared by its ToString name.
            Assert.Equal("Calls", Peek(Of Object)(form, "_currentView").ToString())

            form.btnNavContacts.PerformClick()
            ' Split yields one more piece than the number of times the call line from 101 to that
            ' number occurs in the server output. For example, two occurrences give a length of 3,
            ' so a higher count means a new call was logged.
            Dim calls = Function() _server.Output.Split({": 101 -> 998901234567,"}, StringSplitOptions.None).Length
            Dim before = calls()
            ' Icon 0 is call.
            ClickIcon(form, Row(form, "Дмитрий Орлов"), 0)
            PumpUntil(Function() calls() > before, "call reaches the PBX")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenuCopiesContactNumber()
        Using form = SignedIn("op1", "op1pass", _server)
            OpenContacts(form)
            Row(form, "Бухгалтерия").Selected = True
            ' Single also asserts that the context menu has exactly one item.
            Dim copy = form.lstContacts.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single()
            copy.PerformClick()
            ' Clipboard.GetText reads the system clipboard, so this checks the number of the
            ' selected row.
            Assert.Equal("74951234567", Clipboard.GetText())
            Shut(form)
        End Using
    End Sub

    ' ---- F. Messages ----

    <Fact>
    Public Sub OpeningAChatLoadsItsHistoryAndSendsAReadReceipt()
        ' The peer signs in as sup and sends to user 1 before op1 signs in, so the message exists
        ' only in the server's history.
        Dim peer As New Peer(_server.Url, "sup", "suppass")
        Try
            Assert.True(Await_(Function() peer.Socket.SendMessageAsync(1, "История до входа")))
            ' The server's echo back to the sender shows that the message was accepted before the
            ' form logs in.
            PumpUntil(Function() peer.Messages.Count > 0, "echo to sender")
            Using form = SignedIn("op1", "op1pass", _server)
                Dim panel = Peek(Of ChatPanel)(form, "_chatPanel")
                PumpUntil(Function() ChatContactOf(form, 3) IsNot Nothing, "chat list")
                ' op1's own id 1 is not among its chat contacts, while id 3, the connected peer,
                ' is listed and online.
                Assert.Null(ChatContactOf(form, 1))
                Assert.True(ChatContactOf(form, 3).IsOnline)
                ' Opening the chat loads the history, in which the peer's message must appear as
                ' incoming.
                panel.SelectContactById(3)
                PumpUntil(Function() Peek(Of List(Of ChatMessage))(panel, "_messages").Any(Function(m) m.Text = "История до входа"), "history")
                Assert.False(Peek(Of List(Of ChatMessage))(panel, "_messages").First(Function(m) m.Text = "История до входа").IsOutgoing)
                ' Opening the chat also sends a read receipt, and the peer receives it with id 1.
                PumpUntil(Function() peer.Reads.Contains(1), "read receipt to the sender")
                Shut(form)
            End Using
        Finally
            ' Finally disconnects the peer even when an assertion fails.
            peer.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SentMessageShowsFromTheEchoAndReachesTheOtherSide()
        ' The peer is op2, which is contact id 2 in the form.
        Dim peer As New Peer(_server.Url, "op2", "op2pass")
        Try
            ' Connecting again while connected replaces the socket with no drop on the way.
            Assert.True(Await_(Function() peer.Socket.ConnectAsync(peer.Service.BaseUrl, peer.Service.SessionToken)))
            Using form = SignedIn("op1", "op1pass", _server)
                Dim panel = Peek(Of ChatPanel)(form, "_chatPanel")
                PumpUntil(Function() ChatContactOf(form, 2) IsNot Nothing, "chat list")
                panel.SelectContactById(2)
                ' The message box is enabled only once a chat is open, so it serves as the signal
                ' that the chat is ready.
                PumpUntil(Function() Peek(Of TextBox)(panel, "txtMessage").Enabled, "chat open")
                ' Typing alone, before sending, must send the typing notice to the peer.
                Peek(Of TextBox)(panel, "txtMessage").Text = "Привет, Борис"
                PumpUntil(Function() peer.Typing.Contains(1), "typing notice")
                Peek(Of Button)(panel, "btnSend").PerformClick()
                PumpUntil(Function() peer.Messages.Any(Function(m) m.Text = "Привет, Борис" AndAlso m.SenderId = 1), "delivered")
                ' The sender's own copy comes from the server echo, so it is awaited separately
                ' from delivery.
                PumpUntil(Function() Peek(Of List(Of ChatMessage))(panel, "_messages").Any(Function(m) m.Text = "Привет, Борис"), "echo shown")
                ' Single means the echo adds the message once, with no second local copy.
                Dim mine = Peek(Of List(Of ChatMessage))(panel, "_messages").Single(Function(m) m.Text = "Привет, Борис")
                Assert.True(mine.IsOutgoing)
                ' The peer sends a read receipt for user 1; the form must mark that same message
                ' object as read, so mine is polled directly.
                Await_(Async Function()
                           Await peer.Socket.SendReadReceiptAsync(1)
                           Return True
                       End Function)
                PumpUntil(Function() mine.IsRead, "read mark")

                ' A message of many 4096-byte reads arrives whole and is scrolled into view.
                Dim longText = String.Concat(Enumerable.Repeat("Клиент просит перезвонить завтра. ", 300))
                ' In UTF-8 each copy of the phrase is 63 bytes (29 Cyrillic letters at 2 bytes
                ' each, plus 5 one-byte characters), so 300 copies make 18,900 bytes, about five
                ' 4096-byte reads.
                Await_(Function() peer.Socket.SendMessageAsync(1, longText))
                PumpUntil(Function() Peek(Of List(Of ChatMessage))(panel, "_messages").Any(Function(m) m.Text = longText), "long message")
                ' Pumps 300 ms more so layout and scrolling can finish after the message reaches
                ' the list.
                Pump(300)
                Dim view = Peek(Of Panel)(panel, "pnlMessages")
                ' The content ends 50 pixels below the newest bubble, whose bottom must be in view.
                Assert.InRange(view.AutoScrollMinSize.Height - 50, 0, view.ClientSize.Height - view.AutoScrollPosition.Y)

                ' Opening another chat by id while this one stays selected opens that chat.
                panel.SelectContactById(3)
                ' SelectContactById(3) switches chats even though another chat is selected; the
                ' title shows contact 3's display name.
                Assert.Equal("Вера Кузнецова", panel.SelectedContact.DisplayName)
                ' No drop was reported, neither from the reconnect at the start nor since.
                Assert.Empty(peer.Drops)
                Shut(form)
            End Using
        Finally
            peer.Close()
        End Try
    End Sub

    <Fact>
    Public Sub IncomingMessageTypingAndStatusEventsShowLive()
        ' The form signs in first and the peer only after the chat list has loaded, so the online
        ' status has to arrive live.
        Using form = SignedIn("op1", "op1pass", _server)
            Dim panel = Peek(Of ChatPanel)(form, "_chatPanel")
            PumpUntil(Function() ChatContactOf(form, 2) IsNot Nothing, "chat list")
            Dim peer As New Peer(_server.Url, "op2", "op2pass")
            PumpUntil(Function() ChatContactOf(form, 2).Status = "online", "online status")
            ' Switching to the Phone view means the incoming message lands outside an open chat
            ' and counts as unread.
            form.btnNavPhone.PerformClick()

            Await_(Function() peer.Socket.SendMessageAsync(1, "Вам сообщение"))
            PumpUntil(Function() form.lblNavMessagesBadge.Visible, "nav badge")
            ' The badge shows the unread count, here a single message.
            Assert.Equal("1", form.lblNavMessagesBadge.Text)
            Assert.Equal(1, ChatContactOf(form, 2).UnreadCount)
            ' The toast's title names the sender.
            Dim toast = Peek(Of NotificationToastForm)(form, "_notificationToast")
            Assert.True(toast.Visible)
            Assert.Contains("Борис Иванов", Peek(Of Label)(toast, "_titleLabel").Text)

            ' The badge opens the Messages view; the open chat shows the other side typing.
            Invoke(form, "OnChatNavBadgeClick", form.lblNavMessagesBadge, EventArgs.Empty)
            ' The badge click has switched the form to the Messages view.
            Assert.Equal("Messages", Peek(Of Object)(form, "_currentView").ToString())
            panel.SelectContactById(2)
            PumpUntil(Function() Peek(Of Label)(panel, "lblChatTitle").Text.Contains("Борис"), "chat open")
            Await_(Async Function()
                       Await peer.Socket.SendTypingAsync(1)
                       Return True
                   End Function)
            ' While the notice is fresh, the status label shows the typing text instead of the
            ' online state.
            PumpUntil(Function() Peek(Of Label)(panel, "lblOnlineStatus").Text = "печатает...", "typing shown")

            ' Pause shows as an operator status; leaving the chat shows offline.
            Await_(Function() peer.Service.SendCallControlAsync("pause", "102"))
            ' A pause sent by the peer reaches op1 as status "paused" while the contact still
            ' counts as online.
            PumpUntil(Function() ChatContactOf(form, 2).Status = "paused", "operator status")
            Assert.True(ChatContactOf(form, 2).IsOnline)
            ' Unpausing restores the operator state on the server, which lasts beyond this test.
            Await_(Function() peer.Service.SendCallControlAsync("unpause", "102"))
            peer.Close()
            ' After the peer disconnects, both the status text and IsOnline must change.
            PumpUntil(Function() ChatContactOf(form, 2).Status = "offline" AndAlso Not ChatContactOf(form, 2).IsOnline, "offline status")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub AnnouncementsButtonListsTheServersAnnouncements()
        Using form = SignedIn("op1", "op1pass", _server)
            Dim panel = Peek(Of ChatPanel)(form, "_chatPanel")
            ' The button switches the panel to the announcements view, which loads the list from
            ' the server.
            Peek(Of Button)(panel, "btnAnnouncements").PerformClick()
            PumpUntil(Function() Peek(Of Panel)(panel, "pnlAnnouncements").Visible, "announcements view")
            ' Waits for an announcement the server already holds.
            PumpUntil(Function() Peek(Of List(Of Announcement))(panel, "_announcements").Any(Function(a) a.Title = "Добро пожаловать"), "listed")
            ' Checks the rendered controls as well, not only the panel's list.
            Assert.True(AllControls(Peek(Of FlowLayoutPanel)(panel, "pnlAnnouncementsList")).Any(Function(c) c.Text = "Добро пожаловать"))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub SupervisorCreatesAnAnnouncementAndAnOperatorCannot()
        Using form = SignedIn("op1", "op1pass", _server)
            PumpUntil(Function() ChatContactOf(form, 2) IsNot Nothing, "chat list")
            ' Signed in as an operator, the panel does not allow creating announcements.
            Assert.False(Peek(Of ChatPanel)(form, "_chatPanel").CanCreateAnnouncements)
            Shut(form)
        End Using
        Using form = SignedIn("sup", "suppass", _server)
            Dim panel = Peek(Of ChatPanel)(form, "_chatPanel")
            ' The permission arrives after sign-in, so it is polled.
            PumpUntil(Function() panel.CanCreateAnnouncements, "create allowed")
            Peek(Of Button)(panel, "btnAnnouncements").PerformClick()
            PumpUntil(Function() Peek(Of Button)(panel, "btnAnnouncementAdd").Visible, "add button")
            ' The dialog is matched by its title; the first two text boxes in control order are
            ' filled as title and body.
            OnForm(Function(f) f.Text = "Новое объявление",
                   Sub(dialog)
                       Dim boxes = AllControls(dialog).OfType(Of TextBox)().ToList()
                       boxes(0).Text = "Планёрка"
                       boxes(1).Text = "В 10:00 в переговорной"
                       ' Single requires exactly one publish button.
                       AllControls(dialog).OfType(Of Button)().Single(Function(b) b.Text = "Опубликовать").PerformClick()
                   End Sub)
            Peek(Of Button)(panel, "btnAnnouncementAdd").PerformClick()
            PumpUntil(Function() Peek(Of List(Of Announcement))(panel, "_announcements").Any(Function(a) a.Title = "Планёрка"), "created and listed")
            Dim onServer = Await_(Function() Peek(Of ChatService)(form, "_chatService").GetAnnouncementsAsync())
            ' The author name comes from the signed-in user; nothing in the dialog sets it.
            Assert.Contains(onServer, Function(a) a.Title = "Планёрка" AndAlso a.Body = "В 10:00 в переговорной" AndAlso a.AuthorName = "Вера Кузнецова")

            ' A chat socket the server closes is reported from its receive thread: the add button
            ' goes and the socket reconnects.
            Dim opened = Function() Text.RegularExpressions.Regex.Matches(_server.Output, "WS chat open: sup").Count
            ' Counts the chat socket opens for sup in the server output before the close, so any
            ' later increase means a reconnect.
            Dim before = opened()
            ' The form's private ClientWebSocket is taken out of its socket client by reflection.
            Dim socket = Peek(Of Net.WebSockets.ClientWebSocket)(Peek(Of ChatWebSocketClient)(form, "_chatWebSocket"), "_webSocket")
            ' With cross-thread checks on, any control touched directly from the receive thread
            ' throws, so reaching the reconnect shows the drop was handled on the UI thread.
            Control.CheckForIllegalCrossThreadCalls = True
            Try
                Await_(Async Function()
                           ' CloseOutputAsync sends a close frame; the server answers it, and the
                           ' client's receive loop sees the socket closed.
                           Await socket.CloseOutputAsync(Net.WebSockets.WebSocketCloseStatus.NormalClosure, "", Threading.CancellationToken.None)
                           Return True
                       End Function)
                PumpUntil(Function() opened() > before, "chat socket reconnected")
            Finally
                ' Reset in Finally so that a failure here does not leave the checks on for other
                ' tests.
                Control.CheckForIllegalCrossThreadCalls = False
            End Try
            ' The add button stays hidden after the drop, even though the socket has reconnected.
            Assert.False(Peek(Of Button)(panel, "btnAnnouncementAdd").Visible)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub PushedAnnouncementShowsBadgeAndToastAndTheBadgeOpensIt()
        Using form = SignedIn("op1", "op1pass", _server)
            ' The Phone view is shown, so the pushed announcement counts as unseen.
            form.btnNavPhone.PerformClick()
            Dim peer As New Peer(_server.Url, "sup", "suppass")
            Try
                Assert.True(Await_(Function() peer.Service.CreateAnnouncementAsync("Срочно", "Обновление в 18:00", "high")))
                PumpUntil(Function() form.lblNavAnnouncementsBadge.Visible, "announcement badge")
                Dim toast = Peek(Of NotificationToastForm)(form, "_notificationToast")
                ' For announcements the toast's title is a fixed text, not the author's name.
                Assert.Equal("Новое объявление", Peek(Of Label)(toast, "_titleLabel").Text)

                Dim panel = Peek(Of ChatPanel)(form, "_chatPanel")
                Invoke(form, "OnAnnouncementNavBadgeClick", form.lblNavAnnouncementsBadge, EventArgs.Empty)
                PumpUntil(Function() Peek(Of Panel)(panel, "pnlAnnouncements").Visible, "announcements view")
                ' The badge click lands in the Messages view with the announcements panel open.
                Assert.Equal("Messages", Peek(Of Object)(form, "_currentView").ToString())
                PumpUntil(Function() Peek(Of List(Of Announcement))(panel, "_announcements").Any(Function(a) a.Title = "Срочно"), "new one listed")
                ' Showing the list marks the announcements as read.
                PumpUntil(Function() Not panel.HasUnreadAnnouncements, "marked read")
            Finally
                peer.Close()
            End Try
            Shut(form)
        End Using
    End Sub

    ' ---- G. Statistics ----

    <Fact>
    Public Sub StatsViewShowsTheServersFiguresAndDrawsThePie()
        Using form = SignedIn("op2", "op2pass", _server)
            Dim service = Peek(Of ChatService)(form, "_chatService")
            ' Some away time so the pie has more than one share.
            Await_(Function() service.SendCallControlAsync("pause", "102"))
            Pump(1500)
            Await_(Function() service.SendCallControlAsync("unpause", "102"))
            form.btnNavStats.PerformClick()
            ' The pie host's Tag is set to the loaded CallStats, so the type check waits for the
            ' load.
            PumpUntil(Function() TypeOf form.pnlPieHost.Tag Is CallStats, "stats loaded")
            Dim stats = CType(form.pnlPieHost.Tag, CallStats)
            ' Reference figures are fetched separately from the server for comparison with the
            ' labels.
            Dim expected = Await_(Function() service.GetStatsAsync())
            ' The label reads "answered / total (percent%)", for example "3 / 4 (75%)".
            Assert.Equal($"{expected.TotalAnswered} / {expected.TotalCalls} ({expected.TotalPercent}%)", form.lblCallsTotal.Text)
            Assert.Equal(expected.StartShift, form.lblShiftStartTime.Text)
            Assert.NotEqual("-", form.lblShiftStartTime.Text)
            ' The user label shows the login name.
            Assert.Equal("op2", form.lblUserEmail.Text)
            Assert.True(stats.AwayPercent > 0 OrElse stats.IdlePercent > 0)

            ' Each share with a part of the pie shows its colour in the pie, left of the legend.
            Using bmp As New Bitmap(form.pnlPieHost.Width, form.pnlPieHost.Height)
                ' DrawToBitmap renders the panel's painting into an offscreen bitmap.
                form.pnlPieHost.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                Dim seen As New HashSet(Of Integer)
                ' Only the left part is scanned: columns up to the smaller of the height and half
                ' the width, minus 10, so the legend's swatches on the right do not count. For
                ' example, a 400×200 panel scans x from 0 to 190.
                For x = 0 To Math.Min(bmp.Height, bmp.Width \ 2) - 10
                    For y = 0 To bmp.Height - 1
                        seen.Add(bmp.GetPixel(x, y).ToArgb())
                    Next
                Next
                Dim shares = {Tuple.Create(stats.TalkPercent, AppTheme.StatsTalk), Tuple.Create(stats.BusyPercent, AppTheme.StatsBusy),
                              Tuple.Create(stats.AwayPercent, AppTheme.StatsAway), Tuple.Create(stats.IdlePercent, AppTheme.StatsIdle)}
                ' The total includes the rejected share, whose colour is not checked.
                Dim total = shares.Sum(Function(s) s.Item1) + stats.RejectedPercent
                For Each share In shares
                    ' Only shares of at least 5% of the total must show their colour. With a total
                    ' of 100, a share of 5 gives 100 >= 100 and is checked, while a share of 4 is
                    ' skipped.
                    If share.Item1 * 20 >= total Then Assert.Contains(share.Item2.ToArgb(), seen)
                    ' A zero share must not be drawn at all.
                    If share.Item1 = 0 Then Assert.DoesNotContain(share.Item2.ToArgb(), seen)
                Next
            End Using
            Shut(form)
        End Using
    End Sub

    ' ---- Rules ----

    <Fact>
    Public Sub OnlyManagerRolesMayCreateAnnouncements()
        ' The form is never shown; the private CanCreateAnnouncements is called by reflection with
        ' a role string.
        Using form As New Form1()
            ' Case and surrounding spaces are ignored: "Supervisor" and " Admin " are both
            ' accepted.
            For Each role In {"manager", "Supervisor", " Admin "}
                Assert.True(CBool(Invoke(form, "CanCreateAnnouncements", role)), role)
            Next
            ' Empty and Nothing are refused, and so is "administrator", so a role that merely
            ' begins with an accepted word does not pass.
            For Each role In {"operator", "", Nothing, "administrator"}
                ' If(role, "Nothing") gives the assertion a readable label when role is Nothing.
                Assert.False(CBool(Invoke(form, "CanCreateAnnouncements", role)), If(role, "Nothing"))
            Next
        End Using
    End Sub
End Class
