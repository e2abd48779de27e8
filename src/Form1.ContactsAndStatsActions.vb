' Handles clicks on the contacts and call-history lists, and loads, edits and shows the phonebook
' and call statistics through _chatService. The mouse-up handlers hit-test icon rectangles on the
' clicked item, then open the edit or delete flow or fill the dial number and start a call.
' Contact changes are sent to the server first, and only a successful reply changes the local
' _contacts list and refreshes the view. The fields _contactsLoading and _contactsLoadedFromServer
' stop a server load from running twice at once or repeating once it has loaded. The statistics
' refresh pulls one snapshot, keeps the progress bar ranges valid and hands the snapshot to the
' pie panel.
Imports System.Buffers
Imports System.Linq
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading.Tasks
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Media
Imports System.Text.Json
Imports OmniPhone.Services
Imports SIPSorcery
Imports SIPSorcery.SIP
Imports SIPSorcery.SIP.App
Imports SIPSorcery.Media
Imports SIPSorceryMedia.Abstractions
Imports SIPSorceryMedia.Windows
Imports Microsoft.Extensions.Logging.Abstractions
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.CoreAudioApi
Imports FlacBox
Imports System.Runtime.Versioning
Imports Svg

Partial Public Class Form1

    ''' <summary>
    ''' Reacts only to the left button. A click on an item whose Tag is not a PhonebookContact does
    ''' nothing.
    ''' </summary>
    Private Async Sub Contacts_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim item = lstContacts.GetItemAt(e.X, e.Y)
        If item Is Nothing Then Exit Sub
        Dim contact = TryCast(item.Tag, PhonebookContact)
        If contact Is Nothing Then Exit Sub
        Dim callRect = GetContactIconBounds(item, ContactIconType.CallIcon)
        Dim editRect = GetContactIconBounds(item, ContactIconType.EditIcon)
        Dim deleteRect = GetContactIconBounds(item, ContactIconType.DeleteIcon)
        ' Order of checks matters: edit is tested before delete, and delete before call, so if
        ' icon rectangles overlap the earlier action wins.
        If editRect.Contains(e.Location) Then
            Await EditContactAsync(contact)
            Exit Sub
        End If
        If deleteRect.Contains(e.Location) Then
            Await DeleteContactAsync(contact)
            Exit Sub
        End If
        If callRect.Contains(e.Location) Then
            Dim number = GetPrimaryNumber(contact)
            ' Without a primary number, an information box is shown and no call is placed.
            If String.IsNullOrWhiteSpace(number) Then
                MessageBox.Show("Контактда ра?ам йў?.", "Контакты", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            SetDialNumber(number)
            Await PlaceCallAsync(number, True)
        End If
    End Sub

    ''' <summary>
    ''' Set while a server request is in flight. Because the loader is an Async Sub, callers cannot
    ''' await it, so this flag is what makes overlapping calls return at once.
    ''' </summary>
    Private _contactsLoading As Boolean = False
    ''' <summary>
    ''' True once the list came from the server or a local change was saved there. It is reset when
    ''' there is no login, so the next call loads again.
    ''' </summary>
    Private _contactsLoadedFromServer As Boolean = False

    ''' <summary>
    ''' force skips the already-loaded check but not the in-flight check, so a forced call during a
    ''' running load is dropped.
    ''' </summary>
    Private Async Sub LoadContactsFromServerAsync(Optional force As Boolean = False)
        If _contactsLoading Then Exit Sub
        If Not force AndAlso _contactsLoadedFromServer Then Exit Sub
        _contactsLoading = True
        ' Any exception is swallowed: the list keeps its previous contents and the loaded flag
        ' keeps its old value, while Finally always clears the loading flag.
        Try
            ' With no service or no login, the visible list is emptied instead of keeping stale
            ' contacts.
            If _chatService Is Nothing OrElse Not _chatService.IsLoggedIn Then
                _contactsLoadedFromServer = False
                ApplyContactsList(New List(Of PhonebookContact)(), True)
                Exit Sub
            End If
            Dim contacts = Await _chatService.GetPhonebookContactsAsync()
            ApplyContactsList(contacts, True)
            _contactsLoadedFromServer = True
        Catch
        Finally
            _contactsLoading = False
        End Try
    End Sub

    Private Async Sub ContactsAdd_Click(sender As Object, e As EventArgs)
        If Not EnsureContactsLoggedIn() Then Exit Sub
        Using dlg As New ContactEditForm("", "", "", "")
            If ShowDialogSafe(dlg) = DialogResult.OK Then
                Dim contact As New PhonebookContact With {
                    .Name = dlg.ContactName,
                    .Mobile = dlg.MobileNumber,
                    .Work = dlg.WorkNumber,
                    .Internal = dlg.InternalNumber
                }
                Dim result = Await _chatService.CreatePhonebookContactAsync(contact)
                If result.Success Then
                    ' If the server returns no contact, the locally built one is added, which has
                    ' no Id from the server.
                    Dim saved = If(result.Contact, contact)
                    If saved IsNot Nothing Then
                        _contacts.Add(saved)
                    End If
                    _contactsLoadedFromServer = True
                    ' Clears the search text so the new contact is not hidden by a filter, then
                    ' runs the search box's lost-focus handler directly as if focus had left it.
                    txtContactsSearch.Text = ""
                    RefreshContactsList("")
                    ContactsSearch_LostFocus(txtContactsSearch, EventArgs.Empty)
                Else
                    MessageBox.Show(If(String.IsNullOrWhiteSpace(result.Message), "Не удалось сохранить контакт.", result.Message), "Контакты", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        End Using
    End Sub

    Private Async Function EditContactAsync(contact As PhonebookContact) As Task
        If contact Is Nothing Then Exit Function
        If Not EnsureContactsLoggedIn() Then Exit Function
        Using dlg As New ContactEditForm(contact.Name, contact.Mobile, contact.Work, contact.Internal)
            If ShowDialogSafe(dlg) = DialogResult.OK Then
                ' A separate object is sent so that a rejected update leaves the listed contact
                ' unchanged.
                Dim updated As New PhonebookContact With {
                    .Id = contact.Id,
                    .Name = dlg.ContactName,
                    .Mobile = dlg.MobileNumber,
                    .Work = dlg.WorkNumber,
                    .Internal = dlg.InternalNumber
                }
                Dim result = Await _chatService.UpdatePhonebookContactAsync(updated)
                If result.Success Then
                    Dim saved = If(result.Contact, updated)
                    ' Copies the saved values into the existing instance rather than replacing it,
                    ' so the same object in _contacts and in the item Tag is updated and its Id is
                    ' kept.
                    contact.Name = saved.Name
                    contact.Mobile = saved.Mobile
                    contact.Work = saved.Work
                    contact.Internal = saved.Internal
                    _contactsLoadedFromServer = True
                    ' Re-applies the current search text so the filter survives the refresh.
                    RefreshContactsList(If(txtContactsSearch Is Nothing, "", txtContactsSearch.Text))
                Else
                    MessageBox.Show(If(String.IsNullOrWhiteSpace(result.Message), "Не удалось обновить контакт.", result.Message), "Контакты", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        End Using
    End Function

    Private Async Function DeleteContactAsync(contact As PhonebookContact) As Task
        If contact Is Nothing Then Exit Function
        If Not EnsureContactsLoggedIn() Then Exit Function
        Dim confirm = MessageBox.Show("Удалить контакт?", "Контакты", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirm <> DialogResult.Yes Then Exit Function
        ' The server delete uses the Id. The local removal then uses the same contact object that
        ' was clicked.
        Dim result = Await _chatService.DeletePhonebookContactAsync(contact.Id)
        If result.Success Then
            _contacts.Remove(contact)
            _contactsLoadedFromServer = True
            RefreshContactsList(If(txtContactsSearch Is Nothing, "", txtContactsSearch.Text))
        Else
            MessageBox.Show(If(String.IsNullOrWhiteSpace(result.Message), "Не удалось удалить контакт.", result.Message), "Контакты", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Function

    Private Async Sub History_MouseUp(sender As Object, e As MouseEventArgs)
        If _historyListView Is Nothing OrElse e.Button <> MouseButtons.Left Then Exit Sub
        Dim item = _historyListView.GetItemAt(e.X, e.Y)
        If item Is Nothing Then Exit Sub
        Dim entry = TryCast(item.Tag, CallLogEntry)
        ' entry is Nothing when the Tag is not a CallLogEntry. The play button bounds are checked
        ' for IsEmpty so that a zero-size rectangle never counts as a hit.
        Dim hasRecording = HasHistoryRecording(entry)
        Dim playBounds = GetHistoryPlayButtonBounds(item, hasRecording)
        If Not playBounds.IsEmpty AndAlso playBounds.Contains(e.Location) Then
            PlayHistoryRecording(entry)
            Exit Sub
        End If
        Dim callBounds = GetHistoryCallButtonBounds(item)
        If Not callBounds.Contains(e.Location) Then Exit Sub
        Dim number = If(entry Is Nothing, "", entry.Number)
        If String.IsNullOrWhiteSpace(number) Then Exit Sub
        SetDialNumber(number)
        Await PlaceCallAsync(number, True)
    End Sub

    Private Async Sub RefreshStatsView()
        ' Any failure is swallowed, leaving the previously shown statistics in place.
        Try
            If _chatService Is Nothing Then Exit Sub
            Dim stats = Await _chatService.GetStatsAsync()
            Dim totalCalls = stats.TotalCalls
            Dim totalAnswered = stats.TotalAnswered
            Dim totalPercent = stats.TotalPercent
            Dim incomingTotal = stats.IncomingTotal
            Dim incomingAnswered = stats.IncomingAnswered
            Dim outgoingTotal = stats.OutgoingTotal
            Dim outgoingAnswered = stats.OutgoingAnswered
            ' Maximum is at least 1, so with zero calls the bar shows empty. Value is clamped
            ' because a ProgressBar throws if Value exceeds Maximum; for example, 7 answered of 5
            ' total gives Value 5.
            pbStatsIncoming.Maximum = Math.Max(1, incomingTotal)
            pbStatsOutgoing.Maximum = Math.Max(1, outgoingTotal)
            pbStatsIncoming.Value = Math.Min(incomingAnswered, pbStatsIncoming.Maximum)
            pbStatsOutgoing.Value = Math.Min(outgoingAnswered, pbStatsOutgoing.Maximum)
            ' A negative work time counts as 0, giving Maximum 1 and Value 0. For 3600 seconds,
            ' Maximum and Value are both 3600, which is a full bar.
            Dim workSeconds As Integer = Math.Max(0, stats.WorkTimeSeconds)
            pbStatsWork.Maximum = Math.Max(1, workSeconds)
            pbStatsWork.Value = Math.Min(workSeconds, pbStatsWork.Maximum)
            Dim incomingPercent = stats.IncomingPercent
            Dim outgoingPercent = stats.OutgoingPercent
            ' Percentages are shown as the service reports them and are not recomputed here.
            lblCallsTotal.Text = $"{totalAnswered} / {totalCalls} ({totalPercent}%)"
            lblIncomingCount.Text = $"{incomingAnswered} / {incomingTotal} ({incomingPercent}%)"
            lblOutgoingCount.Text = $"{outgoingAnswered} / {outgoingTotal} ({outgoingPercent}%)"
            If lblShiftStartTime IsNot Nothing Then lblShiftStartTime.Text = stats.StartShift
            If lblWorkTotal IsNot Nothing Then lblWorkTotal.Text = stats.WorkTime
            lblUpdatedFooter.Text = $"Обновлено: {DateTime.Now:HH:mm}"

            ' Обновляем логин
            If lblUserEmail IsNot Nothing Then
                lblUserEmail.Text = _chatService.CurrentUsername
                ' Центрируем по ширине pnlViewStats
                lblUserEmail.Location = New Point((pnlViewStats.Width - lblUserEmail.Width) \ 2, lblUserEmail.Location.Y)
            End If
            ' Layout runs after the texts are set, so it works with the new label contents.
            LayoutStatsView()
            UpdateStatsBarsFromProgress()
            ' The snapshot is handed to the pie panel through its Tag, and Invalidate makes the
            ' panel repaint.
            pnlPieHost.Tag = stats
            pnlPieHost.Invalidate()
        Catch
        End Try
    End Sub
End Class
