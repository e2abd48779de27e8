' Builds and runs the call-history view and the contacts search on the main form. The history top
' bar holds a direction filter dropdown and a search box that shows a placeholder when empty.
' Changing either calls RefreshHistoryView. That method gets entries from the history service by
' filter text, keeps those matching the search, and fills an owner-drawn ListView grouped into
' today and earlier. Each row's Tag holds its CallLogEntry, which History_DrawItem reads to paint
' it. The hover fields are written by the mouse handlers and read during painting, so both must
' agree on the button bounds. InitializeHistoryView must run before the list exists; until then
' refreshes bind the fallback grid.
Imports System.IO
Imports System.ComponentModel
Imports OmniPhone.Services
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports Microsoft.Win32
Imports SIPSorcery.SIP
Imports SIPSorcery.Net
Imports SIPSorcery.SIP.App
Imports SIPSorceryMedia.Abstractions
Imports Microsoft.Extensions.Logging
Imports NAudio
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Dmo
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' One-time guard for InitializeHistoryView. It is set before any setup step runs, so a step
    ''' that throws is not retried later.
    ''' </summary>
    Private _historyListInitialized As Boolean
    ''' <summary>
    ''' Index of the row under the mouse. MouseMove sets it to -1 when no row is hit, and MouseLeave
    ''' does the same. DrawItem compares it with each item index.
    ''' </summary>
    Private _historyHoverIndex As Integer
    ''' <summary>
    ''' True only while the pointer is over the hovered row's call button. MouseMove gives the play
    ''' button priority, so this and the play flag are never both set.
    ''' </summary>
    Private _historyHoverOnCall As Boolean
    Private _historyHoverOnPlay As Boolean
    ''' <summary>
    ''' Created in InitializeHistoryTopBar. When empty and unfocused it shows the placeholder
    ''' "Найти". RefreshHistoryView treats that text as an empty search.
    ''' </summary>
    Private _historySearchBox As TextBox
    Private _historySearchPanel As Panel
    Private _historyEmptyLabel As Label
    ''' <summary>
    ''' These fonts are created once with the form and reused by every DrawItem call.
    ''' </summary>
    Private ReadOnly _historyMetaFont As New Font("Segoe UI", 8.5F)
    Private ReadOnly _historyNumberFont As New Font("Segoe UI", 10.0F, FontStyle.Bold)
    Private ReadOnly _historyIconFont As New Font("Segoe MDL2 Assets", 11.0F)
    Private ReadOnly _historyDirectionFont As New Font("Segoe MDL2 Assets", 12.0F)

    ''' <summary>
    ''' Keyed by string. ResetHistoryCaches empties it.
    ''' </summary>
    Private ReadOnly _historyRecordingIndex As New Dictionary(Of String, List(Of RecordingInfo))

    ''' <summary>
    ''' Rebuilds the contacts list from _contacts on every call. ContactMatchesFilter decides each
    ''' match against a trimmed, lower-cased filter. BeginUpdate/EndUpdate keep the list from
    ''' repainting per item.
    ''' </summary>
    Private Sub RefreshContactsList(filter As String)
        lstContacts.BeginUpdate()
        lstContacts.Items.Clear()

        Dim filterText = filter
        ' The search box placeholder counts as no filter. Example: text "Найти" becomes "", so
        ' every contact that matches an empty filter is listed.
        If filterText = "Найти" Then
            filterText = ""
        End If

        Dim visibleCount As Integer = 0
        ' If turns a Nothing filter into "", so Trim and ToLower never see Nothing.
        Dim normalizedFilter = (If(filterText, "")).Trim().ToLower()

        For Each contact In _contacts
            If ContactMatchesFilter(contact, normalizedFilter) Then
                Dim item As New ListViewItem(contact.Name)
                item.SubItems.Add(GetPrimaryNumber(contact))
                ' The contact is kept in Tag so lstContacts_DoubleClick can recover it without a
                ' lookup.
                item.Tag = contact
                lstContacts.Items.Add(item)
                visibleCount += 1
            End If
        Next

        lstContacts.EndUpdate()
        ' The count of rows actually added drives the contacts empty-state display.
        UpdateContactsEmptyState(visibleCount)
    End Sub

    Private Sub txtContactsSearch_TextChanged(sender As Object, e As EventArgs) Handles txtContactsSearch.TextChanged
        RefreshContactsList(txtContactsSearch.Text)
    End Sub

    ''' <summary>
    ''' Copies the selected contact's primary number into the dialer and switches to the Calls view.
    ''' It stops silently when nothing is selected, the Tag is not a contact, or the number is
    ''' blank.
    ''' </summary>
    Private Sub lstContacts_DoubleClick(sender As Object, e As EventArgs) Handles lstContacts.DoubleClick
        If lstContacts.SelectedItems.Count = 0 Then Return

        Dim contact = TryCast(lstContacts.SelectedItems(0).Tag, PhonebookContact)
        If contact Is Nothing Then Return

        Dim primary = GetPrimaryNumber(contact)
        If String.IsNullOrWhiteSpace(primary) Then Return

        SetDialNumber(primary)
        SelectView(MainView.Calls)
    End Sub

    ''' <summary>
    ''' Runs the setup steps in order: top bar, then list, then empty-state label. The label is
    ''' added after the list and brought to front, so it sits above it. An exception from any step
    ''' is swallowed, and the guard keeps the remaining steps from ever running.
    ''' </summary>
    Private Sub InitializeHistoryView()
        If _historyListInitialized Then Return
        _historyListInitialized = True

        Try
            If pnlViewHistory IsNot Nothing Then
                pnlViewHistory.BackColor = Color.FromArgb(245, 245, 245)
            End If

            InitializeHistoryTopBar()
            InitializeHistoryList()
            InitializeHistoryEmptyState()
        Catch
        End Try
    End Sub

    Private Sub InitializeHistoryTopBar()
        If pnlHistoryTop Is Nothing Then Return

        pnlHistoryTop.Height = 58
        pnlHistoryTop.BackColor = Color.FromArgb(245, 245, 245)

        ' Remove the designer layout so we can control spacing/rounding.
        pnlHistoryTop.Controls.Clear()

        ' Two columns: a fixed 210 px column for the filter dropdown, and the rest for the search
        ' panel.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(16, 10, 16, 10),
            .BackColor = Color.FromArgb(245, 245, 245)
        }

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        cmbHistoryFilter.DropDownStyle = ComboBoxStyle.DropDownList
        cmbHistoryFilter.BackColor = Color.White
        cmbHistoryFilter.FlatStyle = FlatStyle.Flat
        cmbHistoryFilter.Margin = New Padding(0, 0, 12, 0)
        cmbHistoryFilter.Height = 30

        ' Keeps the current dropdown text across the item rebuild below. A blank text starts at
        ' "Все звонки".
        Dim selectedValue As String
        If String.IsNullOrWhiteSpace(cmbHistoryFilter.Text) Then
            selectedValue = "Все звонки"
        Else
            selectedValue = cmbHistoryFilter.Text
        End If
        cmbHistoryFilter.Items.Clear()
        cmbHistoryFilter.Items.AddRange(New Object() {
            "Все звонки",
            "Входящие",
            "Исходящие",
            "Все пропущенные",
            "Входящие пропущ.",
            "Исходящие не дозв."
        })

        ' Text that is not one of the six fixed items falls back to "Все звонки". Changing the
        ' selection raises SelectedIndexChanged, so RefreshHistoryView can run here before the
        ' list exists. In that case it binds the grid, and InitializeHistoryList unbinds it right
        ' after.
        If cmbHistoryFilter.Items.Contains(selectedValue) Then
            cmbHistoryFilter.SelectedItem = selectedValue
        Else
            cmbHistoryFilter.SelectedItem = "Все звонки"
        End If

        ' The white panel with inner padding wraps a borderless TextBox, so the rounded region
        ' gives the search field its rounded white background.
        _historySearchPanel = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(12, 6, 12, 6)
        }

        _historySearchBox = New TextBox() With {
            .Multiline = False,
            .BorderStyle = BorderStyle.None,
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(140, 140, 140),
            .Text = "Найти",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0)
        }

        ' Focus handlers swap the placeholder in and out. TextChanged refreshes the list on every
        ' keystroke.
        AddHandler _historySearchBox.GotFocus, AddressOf HistorySearch_GotFocus
        AddHandler _historySearchBox.LostFocus, AddressOf HistorySearch_LostFocus
        AddHandler _historySearchBox.TextChanged, AddressOf HistorySearch_TextChanged

        _historySearchPanel.Controls.Add(_historySearchBox)

        layout.Controls.Add(cmbHistoryFilter, 0, 0)
        layout.Controls.Add(_historySearchPanel, 1, 0)

        pnlHistoryTop.Controls.Add(layout)

        ' The rounded region is computed for the panel's current size, so it is rebuilt on every
        ' resize; the call after it covers the initial size.
        AddHandler _historySearchPanel.SizeChanged,
            Sub()
                ApplyRoundedRegion(_historySearchPanel, 16)
            End Sub

        ApplyRoundedRegion(_historySearchPanel, 16)
    End Sub

    ''' <summary>
    ''' Clears the placeholder on focus and switches to black text. The Text change raises
    ''' TextChanged, so the list refreshes with an empty search.
    ''' </summary>
    Private Sub HistorySearch_GotFocus(sender As Object, e As EventArgs)
        If _historySearchBox Is Nothing Then Return

        If _historySearchBox.Text = "Найти" Then
            _historySearchBox.Text = ""
            _historySearchBox.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Restores the placeholder when the box is left blank. This also raises TextChanged, but the
    ''' placeholder counts as empty, so the rows stay the same.
    ''' </summary>
    Private Sub HistorySearch_LostFocus(sender As Object, e As EventArgs)
        If _historySearchBox Is Nothing Then Return

        If String.IsNullOrWhiteSpace(_historySearchBox.Text) Then
            _historySearchBox.Text = "Найти"
            _historySearchBox.ForeColor = Color.FromArgb(140, 140, 140)
        End If
    End Sub

    Private Sub HistorySearch_TextChanged(sender As Object, e As EventArgs)
        RefreshHistoryView()
    End Sub

    ''' <summary>
    ''' Hides the designer grid and replaces it with an owner-drawn ListView. Every pixel of a row
    ''' comes from History_DrawItem.
    ''' </summary>
    Private Sub InitializeHistoryList()
        If grpHistory Is Nothing Then Return

        If dgvCallLog IsNot Nothing Then
            ' The grid is hidden and unbound. RefreshHistoryView binds it again only as the fallback
            ' when the list is missing.
            dgvCallLog.Visible = False
            dgvCallLog.Dock = DockStyle.None
            dgvCallLog.DataSource = Nothing
        End If

        _historyListView = New ListView() With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.None,
            .View = View.Details,
            .FullRowSelect = True,
            .HeaderStyle = ColumnHeaderStyle.None,
            .HideSelection = False,
            .OwnerDraw = True,
            .BackColor = Color.FromArgb(245, 245, 245)
        }

        ' The single column starts at 380 px. History_ListResize then keeps it at the client width
        ' minus 4, so it tracks the control.
        _historyListView.Columns.Add("History", 380)

        ' The image list holds no images; its 1×52 image size is there to make each Details row 52
        ' px tall, which the drawing code lays out against.
        Dim imageList As New ImageList() With {
            .ImageSize = New Size(1, 52),
            .ColorDepth = ColorDepth.Depth8Bit
        }
        _historyListView.SmallImageList = imageList

        AddHandler _historyListView.DrawItem, AddressOf History_DrawItem
        AddHandler _historyListView.DrawSubItem, AddressOf History_DrawSubItem
        AddHandler _historyListView.DrawColumnHeader, AddressOf History_DrawColumnHeader
        AddHandler _historyListView.MouseMove, AddressOf History_MouseMove
        AddHandler _historyListView.MouseLeave, AddressOf History_MouseLeave
        AddHandler _historyListView.MouseUp, AddressOf History_MouseUp
        AddHandler _historyListView.Resize, AddressOf History_ListResize

        grpHistory.Controls.Add(_historyListView)
        _historyListView.BringToFront()
        ' Called once directly so the column width matches the client size before the first resize
        ' event.
        History_ListResize(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns early if the label already exists, so a second call does not add a duplicate.
    ''' </summary>
    Private Sub InitializeHistoryEmptyState()
        If grpHistory Is Nothing OrElse _historyEmptyLabel IsNot Nothing Then Return

        _historyEmptyLabel = New Label() With {
            .AutoSize = True,
            .Text = "Нет звонков",
            .Font = New Font("Segoe UI", 11, FontStyle.Regular),
            .ForeColor = Color.FromArgb(120, 120, 120),
            .BackColor = Color.Transparent,
            .Visible = False
        }

        grpHistory.Controls.Add(_historyEmptyLabel)
        _historyEmptyLabel.BringToFront()
        ' The label is re-centered whenever the group box resizes; History_ListResize re-centers
        ' it as well.
        AddHandler grpHistory.Resize, AddressOf History_ViewResize

        CenterHistoryEmptyLabel()
    End Sub

    Private Sub History_ViewResize(sender As Object, e As EventArgs)
        CenterHistoryEmptyLabel()
    End Sub

    Private Sub CenterHistoryEmptyLabel()
        If grpHistory Is Nothing OrElse _historyEmptyLabel Is Nothing Then Return

        ' Integer division centers the label. Example: client width 400 and label width 90 give x
        ' = 155. Negative results are clamped to 0, so a small box pins the label at the top-left.
        Dim x = (grpHistory.ClientSize.Width - _historyEmptyLabel.Width) \ 2
        Dim y = (grpHistory.ClientSize.Height - _historyEmptyLabel.Height) \ 2

        If x < 0 Then x = 0
        If y < 0 Then y = 0

        _historyEmptyLabel.Location = New Point(x, y)
    End Sub

    Private Sub UpdateHistoryEmptyState(itemCount As Integer)
        If _historyEmptyLabel Is Nothing Then Return

        ' Shown only when no row is visible, whether because there are no entries or none match
        ' the search.
        _historyEmptyLabel.Visible = (itemCount = 0)
        CenterHistoryEmptyLabel()
    End Sub

    Private Sub cmbHistoryFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbHistoryFilter.SelectedIndexChanged
        RefreshHistoryView()
    End Sub

    Private Sub ResetHistoryCaches()
        _historyRecordingIndex.Clear()
    End Sub

    ''' <summary>
    ''' Gets entries from the service by the dropdown text, then applies the search text in memory
    ''' and groups rows by date. If the list is not built yet, the grid is bound to the service
    ''' result instead. Exceptions are swallowed, so a failed refresh leaves whatever was shown.
    ''' </summary>
    Private Sub RefreshHistoryView()
        Try
            If _historyService Is Nothing Then Return

            Dim filterText As String = cmbHistoryFilter.Text

            If _historyListView Is Nothing Then
                dgvCallLog.DataSource = _historyService.GetFiltered(filterText)
                Return
            End If

            Dim searchText As String = ""
            If _historySearchBox IsNot Nothing Then
                searchText = _historySearchBox.Text
                If searchText = "Найти" Then searchText = ""
            End If

            ' Normalized once here, so HistoryMatchesSearch only compares lower-case substrings.
            Dim normalizedSearch As String = searchText.Trim().ToLower()
            Dim filtered As BindingList(Of CallLogEntry) = _historyService.GetFiltered(filterText)

            _historyListView.BeginUpdate()
            ' Items and groups are both rebuilt on each refresh. Hover indices from before may now
            ' point past the end, which is why the mouse handlers bounds-check them.
            _historyListView.Items.Clear()
            _historyListView.Groups.Clear()

            Dim todayGroup As New ListViewGroup("Сегодня")
            Dim earlierGroup As New ListViewGroup("Ранее")
            _historyListView.Groups.Add(todayGroup)
            _historyListView.Groups.Add(earlierGroup)

            Dim visibleCount As Integer = 0

            For Each entry In filtered
                If Not HistoryMatchesSearch(entry, normalizedSearch) Then Continue For

                Dim item As New ListViewItem(entry.Number)
                item.Tag = entry

                ' An entry whose time is blank or unparseable falls into today's group, because
                ' GetHistoryEntryDate returns Today for it.
                Dim entryDate = GetHistoryEntryDate(entry).Date
                If entryDate = DateTime.Today Then
                    item.Group = todayGroup
                Else
                    item.Group = earlierGroup
                End If

                _historyListView.Items.Add(item)
                visibleCount += 1
            Next

            _historyListView.EndUpdate()
            UpdateHistoryEmptyState(visibleCount)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Matches when the lower-cased search text is a substring of the number, raw status or time
    ''' text; a blank search matches everything. The status tested is the stored Status, not the
    ''' Russian label drawn in the row. Example: "909" matches the number "+79091234567".
    ''' </summary>
    Private Function HistoryMatchesSearch(entry As CallLogEntry, searchLower As String) As Boolean
        If entry Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(searchLower) Then Return True

        Dim numberMatch = (If(entry.Number, "")).ToLower().Contains(searchLower)
        Dim statusMatch = (If(entry.Status, "")).ToLower().Contains(searchLower)
        Dim timeMatch = (If(entry.Time, "")).ToLower().Contains(searchLower)

        Return numberMatch OrElse statusMatch OrElse timeMatch
    End Function

    ''' <summary>
    ''' Parses Time with the current culture's rules. Nothing, blank or unparseable input returns
    ''' Today, so such entries display and group as today.
    ''' </summary>
    Private Function GetHistoryEntryDate(entry As CallLogEntry) As DateTime
        If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.Time) Then Return DateTime.Today

        Dim parsed As DateTime
        If DateTime.TryParse(entry.Time, parsed) Then
            Return parsed
        End If
        Return DateTime.Today
    End Function

    ''' <summary>
    ''' Today's entries show only "HH:mm"; older entries show day, month, year and time. Fallback
    ''' entries always show as today at midnight.
    ''' </summary>
    Private Function FormatHistoryTime(entry As CallLogEntry) As String
        Dim dt = GetHistoryEntryDate(entry)
        If dt.Date = DateTime.Today Then
            Return dt.ToString("HH:mm")
        End If
        Return dt.ToString("dd.MM.yyyy HH:mm")
    End Function

    ''' <summary>
    ''' A case-insensitive substring test, so any status containing "miss", "cancel" or "reject"
    ''' counts as missed. A Nothing status counts as not missed.
    ''' </summary>
    Private Function IsHistoryMissed(entry As CallLogEntry) As Boolean
        If entry Is Nothing OrElse entry.Status Is Nothing Then Return False
        Dim status = entry.Status.ToLower()
        Return status.Contains("miss") OrElse status.Contains("cancel") OrElse status.Contains("reject")
    End Function

    ''' <summary>
    ''' Exact match ignoring case. A direction that is neither "Incoming" nor "Outgoing" makes both
    ''' checks false.
    ''' </summary>
    Private Function IsHistoryIncoming(entry As CallLogEntry) As Boolean
        Return entry IsNot Nothing AndAlso String.Equals(entry.Direction, "Incoming", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsHistoryOutgoing(entry As CallLogEntry) As Boolean
        Return entry IsNot Nothing AndAlso String.Equals(entry.Direction, "Outgoing", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A neutral dot is returned for Nothing entries and for any other direction.
    ''' </summary>
    Private Function GetHistoryDirectionGlyph(entry As CallLogEntry) As String
        If IsHistoryIncoming(entry) Then Return "↙"
        If IsHistoryOutgoing(entry) Then Return "↗"
        Return "•"
    End Function

    ''' <summary>
    ''' The colour comes from direction and missed state: the theme danger colour for missed
    ''' incoming calls and for missed calls of unknown direction, and a fixed RGB for each other
    ''' case. DrawItem uses it for both the arrow and the status text.
    ''' </summary>
    Private Function GetHistoryAccentColor(entry As CallLogEntry) As Color
        If IsHistoryIncoming(entry) Then
            Return If(IsHistoryMissed(entry), AppTheme.RedDanger, Color.FromArgb(52, 152, 219))
        ElseIf IsHistoryOutgoing(entry) Then
            Return If(IsHistoryMissed(entry), Color.FromArgb(230, 126, 34), Color.FromArgb(65, 209, 115))
        End If

        Return If(IsHistoryMissed(entry), AppTheme.RedDanger, Color.FromArgb(120, 120, 120))
    End Function

    ''' <summary>
    ''' Labels follow the same direction/missed split as the accent colour. Nothing gives "", and an
    ''' unknown direction gives a generic label.
    ''' </summary>
    Private Function GetHistoryStatusLabel(entry As CallLogEntry) As String
        If entry Is Nothing Then Return ""
        If IsHistoryIncoming(entry) Then
            Return If(IsHistoryMissed(entry), "Входящий пропущен", "Входящий")
        End If
        If IsHistoryOutgoing(entry) Then
            Return If(IsHistoryMissed(entry), "Исходящий не дозв.", "Исходящий")
        End If
        Return If(IsHistoryMissed(entry), "Пропущенный", "Звонок")
    End Function

    ''' <summary>
    ''' Nothing is drawn for the header, which is hidden anyway. Each whole row is painted in
    ''' History_DrawItem.
    ''' </summary>
    Private Sub History_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        e.DrawDefault = False
    End Sub

    Private Sub History_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        e.DrawDefault = False
    End Sub

    ''' <summary>
    ''' Paints one 52 px row. A direction arrow sits in the left 48 px. Two text lines fill the
    ''' middle: time and status on top, number and duration below. Square play and call buttons sit
    ''' at the right, followed by a separator line.
    ''' </summary>
    Private Sub History_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        e.DrawDefault = False

        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim bounds = e.Bounds
        Dim isSelected = e.Item.Selected
        Dim isHovered = e.ItemIndex = _historyHoverIndex

        ' The background is white when selected and light grey when hovered; otherwise it matches
        ' the panel so rows blend with it.
        Dim defaultBack = If(pnlViewHistory IsNot Nothing, pnlViewHistory.BackColor, Color.FromArgb(245, 245, 245))
        Dim backColor = If(isSelected, Color.White,
            If(isHovered, Color.FromArgb(235, 235, 235), defaultBack))

        Using bgBrush As New SolidBrush(backColor)
            g.FillRectangle(bgBrush, bounds)
        End Using

        ' The entry can be Nothing. Every helper accepts Nothing, so such a row draws blank text,
        ' the dot glyph and the grey accent.
        Dim entry = TryCast(e.Item.Tag, CallLogEntry)
        Dim primary As String = If(entry IsNot Nothing, entry.Number, "")
        Dim meta As String = If(entry IsNot Nothing, FormatHistoryTime(entry), "")
        Dim secondary As String = If(entry IsNot Nothing, entry.Duration, "")
        ' A blank duration shows as "-", so the right column is never empty.
        If String.IsNullOrWhiteSpace(secondary) Then secondary = "-"

        Dim directionGlyph = GetHistoryDirectionGlyph(entry)
        Dim directionColor = GetHistoryAccentColor(entry)

        Dim dirSize = g.MeasureString(directionGlyph, _historyDirectionFont)
        Dim dirX = bounds.X + 16
        Dim dirY = bounds.Y + (bounds.Height - dirSize.Height) / 2
        Using dirBrush As New SolidBrush(directionColor)
            g.DrawString(directionGlyph, _historyDirectionFont, dirBrush, dirX, dirY)
        End Using

        ' The recording check runs on every paint. When a recording exists, the right inset grows
        ' from 56 to 92 px to make room for the play button.
        Dim hasRecording = HasHistoryRecording(entry)
        Dim playBounds = GetHistoryPlayButtonBounds(e.Item, hasRecording)
        Dim rightInset As Integer = 56
        If Not playBounds.IsEmpty Then
            rightInset += 36
        End If

        Dim contentX = bounds.X + 48
        ' contentWidth is a width measured from contentX, not an x coordinate, and is never below
        ' 10. For a 380 px row with a recording: 380 - 48 - 92 = 240.
        Dim contentWidth = Math.Max(10, bounds.Width - contentX - rightInset)
        Dim statusText = GetHistoryStatusLabel(entry)
        ' The status width is at least 84 and at most half of contentWidth, but never below 84
        ' even when half is smaller. With contentWidth 240 and a 70 px label: 76 is raised to 84,
        ' under the 120 cap.
        Dim statusWidth = Math.Min(Math.Max(84, TextRenderer.MeasureText(statusText, _historyMetaFont).Width + 6), Math.Max(84, contentWidth \ 2))
        ' Status is right-aligned at the end of the content area, and time takes what is left
        ' minus a 6 px gap. Example: contentWidth 240 and statusWidth 84 put status at contentX +
        ' 156 and give time 150 px.
        Dim statusBounds = New Rectangle(contentX + Math.Max(0, contentWidth - statusWidth), bounds.Y + 8, statusWidth, 16)
        Dim timeBounds = New Rectangle(contentX, bounds.Y + 8, Math.Max(10, statusBounds.X - contentX - 6), 16)

        ' The duration column is a third of contentWidth, clamped to 40..68. With 240 it is 68, so
        ' the number gets 240 - 68 - 8 = 164 px.
        Dim durationMaxWidth = Math.Min(68, Math.Max(40, contentWidth \ 3))
        Dim numberWidth = Math.Max(10, contentWidth - durationMaxWidth - 8)
        ' The second text line starts 26 px below the row top, just under the 16 px first line
        ' that starts at 8.
        Dim primaryRect = New Rectangle(contentX, bounds.Y + 26, numberWidth, 20)
        Dim secondaryRect = New Rectangle(primaryRect.Right + 8, bounds.Y + 26, durationMaxWidth, 20)

        TextRenderer.DrawText(g, meta, _historyMetaFont, timeBounds, Color.FromArgb(120, 120, 120),
                               TextFormatFlags.EndEllipsis)
        TextRenderer.DrawText(g, statusText, _historyMetaFont, statusBounds, directionColor,
                               TextFormatFlags.EndEllipsis Or TextFormatFlags.Right)

        TextRenderer.DrawText(g, primary, _historyNumberFont, primaryRect, Color.FromArgb(30, 30, 30),
                               TextFormatFlags.EndEllipsis)

        TextRenderer.DrawText(g, secondary, _historyMetaFont, secondaryRect, Color.FromArgb(120, 120, 120),
                               TextFormatFlags.EndEllipsis Or TextFormatFlags.Right)

        ' For a real item the call bounds are never empty, so the call button is drawn on every
        ' row.
        Dim callBounds = GetHistoryCallButtonBounds(e.Item)
        If Not playBounds.IsEmpty Then
            ' The darker shade applies only when the hover flag is set and this is the hovered
            ' row, so other rows keep the idle shade.
            Dim playBack = If(_historyHoverOnPlay AndAlso e.ItemIndex = _historyHoverIndex,
                Color.FromArgb(210, 210, 210),
                Color.FromArgb(225, 225, 225))
            Using playFill As New SolidBrush(playBack)
                g.FillRectangle(playFill, playBounds)
            End Using
            ' A rounded path in the same colour is filled over the square fill.
            ApplyRoundedRect(g, playBounds, 8, playBack)

            ' The glyph is centered in the button using its measured size in the icon font.
            Dim playGlyph As Char = ChrW(&HE768)
            Dim playSize = g.MeasureString(playGlyph, _historyIconFont)
            Dim playX = playBounds.X + (playBounds.Width - playSize.Width) / 2
            Dim playY = playBounds.Y + (playBounds.Height - playSize.Height) / 2
            Using playBrush As New SolidBrush(Color.FromArgb(60, 120, 200))
                g.DrawString(playGlyph, _historyIconFont, playBrush, playX, playY)
            End Using
        End If

        If Not callBounds.IsEmpty Then
            Dim callBack = If(_historyHoverOnCall AndAlso e.ItemIndex = _historyHoverIndex,
                Color.FromArgb(210, 210, 210),
                Color.FromArgb(225, 225, 225))
            Using callFill As New SolidBrush(callBack)
                g.FillRectangle(callFill, callBounds)
            End Using
            ApplyRoundedRect(g, callBounds, 8, callBack)

            Dim callGlyph As Char = ChrW(&HE717)
            Dim iconSize = g.MeasureString(callGlyph, _historyIconFont)
            Dim iconX = callBounds.X + (callBounds.Width - iconSize.Width) / 2
            Dim iconY = callBounds.Y + (callBounds.Height - iconSize.Height) / 2
            Using iconBrush As New SolidBrush(Color.FromArgb(80, 80, 80))
                g.DrawString(callGlyph, _historyIconFont, iconBrush, iconX, iconY)
            End Using
        End If

        ' The separator runs 12 px in from each side on the row's last pixel line.
        Using sepPen As New Pen(Color.FromArgb(230, 230, 230))
            g.DrawLine(sepPen, bounds.X + 12, bounds.Bottom - 1, bounds.Right - 12, bounds.Bottom - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed path from four corner arcs, each r pixels wide, and fills it. A radius below
    ''' 1 is raised to 1 so the arcs have a size.
    ''' </summary>
    Private Sub ApplyRoundedRect(g As Graphics, rect As Rectangle, radius As Integer, fillColor As Color)
        Using path As New Drawing2D.GraphicsPath()
            Dim r = Math.Max(1, radius)
            path.AddArc(rect.X, rect.Y, r, r, 180, 90)
            path.AddArc(rect.Right - r, rect.Y, r, r, 270, 90)
            path.AddArc(rect.Right - r, rect.Bottom - r, r, r, 0, 90)
            path.AddArc(rect.X, rect.Bottom - r, r, r, 90, 90)
            path.CloseFigure()

            Using brush As New SolidBrush(fillColor)
                g.FillPath(brush, path)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Hit-tests the row and its buttons, using the same bounds helpers as DrawItem so hover
    ''' matches what is painted. Only the old and new rows are invalidated, and only when the index
    ''' or a button flag changed. Both indices are bounds-checked because a refresh may have removed
    ''' rows.
    ''' </summary>
    Private Sub History_MouseMove(sender As Object, e As MouseEventArgs)
        If _historyListView Is Nothing Then Return

        Dim hoveredItem = _historyListView.GetItemAt(e.X, e.Y)
        Dim hoveredIndex = If(hoveredItem IsNot Nothing, hoveredItem.Index, -1)
        Dim hoverOnCall = False
        Dim hoverOnPlay = False

        If hoveredItem IsNot Nothing Then
            Dim entry = TryCast(hoveredItem.Tag, CallLogEntry)
            Dim hasRecording = HasHistoryRecording(entry)
            Dim playBounds = GetHistoryPlayButtonBounds(hoveredItem, hasRecording)
            Dim buttonBounds = GetHistoryCallButtonBounds(hoveredItem)

            ' The play button is tested first. A point inside it never also counts as the call
            ' button.
            hoverOnPlay = (Not playBounds.IsEmpty AndAlso playBounds.Contains(e.Location))
            hoverOnCall = buttonBounds.Contains(e.Location) AndAlso Not hoverOnPlay
        End If

        Dim changed As Boolean =
            _historyHoverIndex <> hoveredIndex OrElse
            _historyHoverOnCall <> hoverOnCall OrElse
            (_historyHoverOnPlay <> hoverOnPlay)

        Dim previousIndex = _historyHoverIndex

        _historyHoverIndex = hoveredIndex
        _historyHoverOnCall = hoverOnCall
        _historyHoverOnPlay = hoverOnPlay

        If changed Then
            If previousIndex >= 0 AndAlso previousIndex < _historyListView.Items.Count Then
                _historyListView.Invalidate(_historyListView.Items(previousIndex).Bounds)
            End If

            If _historyHoverIndex >= 0 AndAlso _historyHoverIndex < _historyListView.Items.Count Then
                _historyListView.Invalidate(_historyListView.Items(_historyHoverIndex).Bounds)
            End If
        End If

        ' The hand cursor shows only over a button; elsewhere it goes back to default.
        _historyListView.Cursor = If(hoverOnCall OrElse hoverOnPlay, Cursors.Hand, Cursors.Default)
    End Sub

    ''' <summary>
    ''' Repaints the last hovered row before clearing state, so its highlight disappears when the
    ''' pointer leaves the list.
    ''' </summary>
    Private Sub History_MouseLeave(sender As Object, e As EventArgs)
        If _historyListView Is Nothing Then Return
        If _historyHoverIndex >= 0 AndAlso _historyHoverIndex < _historyListView.Items.Count Then
            _historyListView.Invalidate(_historyListView.Items(_historyHoverIndex).Bounds)
        End If
        _historyHoverIndex = -1
        _historyHoverOnCall = False
        _historyHoverOnPlay = False
        _historyListView.Cursor = Cursors.Default
    End Sub

    Private Sub History_ListResize(sender As Object, e As EventArgs)
        If _historyListView Is Nothing Then Return

        If _historyListView.Columns.Count > 0 Then
            ' The single column is kept at the client width minus 4, so the drawn row follows the
            ' list width.
            _historyListView.Columns(0).Width = _historyListView.ClientSize.Width - 4
        End If

        CenterHistoryEmptyLabel()
    End Sub

    ''' <summary>
    ''' Places a square button 16 px in from the row's right edge, centered vertically. Example:
    ''' with row Right at 380 and a size of 32, x is 332, and a 52 px row gives y = Y + 10.
    ''' </summary>
    Private Function GetHistoryCallButtonBounds(item As ListViewItem) As Rectangle
        If item Is Nothing Then Return Rectangle.Empty
        Dim bounds = item.Bounds
        Dim btnSize = HistoryButtonSize
        Dim x = bounds.Right - btnSize - 16
        Dim y = bounds.Y + (bounds.Height - btnSize) \ 2
        Return New Rectangle(x, y, btnSize, btnSize)
    End Function

    ''' <summary>
    ''' Only rows with a recording get this button. It sits left of the call button with an 8 px
    ''' gap; with the call button at x 332 and size 32, it is at x 292.
    ''' </summary>
    Private Function GetHistoryPlayButtonBounds(item As ListViewItem, hasRecording As Boolean) As Rectangle
        If item Is Nothing OrElse Not hasRecording Then Return Rectangle.Empty

        Dim callBounds = GetHistoryCallButtonBounds(item)
        If callBounds.IsEmpty Then Return Rectangle.Empty

        Dim btnSize = HistoryButtonSize
        Dim x = callBounds.X - 8 - btnSize
        Dim y = callBounds.Y
        Return New Rectangle(x, y, btnSize, btnSize)
    End Function

    ''' <summary>
    ''' A recording counts as present whenever the looked-up path is not blank; the file itself is
    ''' not checked here.
    ''' </summary>
    Private Function HasHistoryRecording(entry As CallLogEntry) As Boolean
        Return Not String.IsNullOrWhiteSpace(GetHistoryRecordingPath(entry))
    End Function

End Class
