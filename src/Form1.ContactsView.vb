' Builds and runs the contacts view of the main form, plus a few header helpers for the compact
' window height, the error status banner, the account label and rounded or circular control
' regions. InitializeContactsView runs once and builds three things: a top bar holding the search
' box and add button, an owner-drawn ListView, and a centered empty-state label. Each list row
' shows an avatar with initials, the name, a number and three action glyphs. Row painting and
' cursor hit testing both get their icon rectangles from GetContactIconBounds, so the two always
' agree. ApplyContactsList replaces the contact collection from any thread and passes the current
' search text to RefreshContactsList.
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Guards InitializeContactsView so the top bar, list handlers and empty label are added at
    ''' most once after a successful run.
    ''' </summary>
    Private _contactsListInitialized As Boolean
    ''' <summary>
    ''' Index of the row under the mouse, or -1 for none; the mouse handlers write it and
    ''' Contacts_DrawItem reads it to pick the hover background.
    ''' </summary>
    Private _contactsHoverIndex As Integer
    ''' <summary>
    ''' Its images are 1 px wide and 52 px tall and are never drawn; in details view the small image
    ''' height sets the row height, giving 52 px rows.
    ''' </summary>
    Private _contactsRowImages As ImageList
    Private _contactsEmptyLabel As Label
    Private _contactsAddButton As Button
    Private _contactsSearchPanel As Panel
    ''' <summary>
    ''' Fonts are created once and reused on every row paint and glyph measurement instead of being
    ''' allocated per paint.
    ''' </summary>
    Private ReadOnly _contactsNameFont As New Font("Segoe UI", 10.0F, FontStyle.Bold)
    Private ReadOnly _contactsNumberFont As New Font("Segoe UI", 9.0F)
    Private ReadOnly _contactsAvatarFont As New Font("Segoe UI", 10.0F, FontStyle.Bold)
    Private ReadOnly _contactsIconFont As New Font("Segoe MDL2 Assets", 11.0F)
    Private Const HistoryButtonSize As Integer = 28

    ''' <summary>
    ''' Collapsing records the expanded window height, hides the right panel and shrinks the window
    ''' to fit only the visible left sections. Expanding restores the recorded height. Any exception
    ''' is swallowed, so a layout failure leaves the window as it was.
    ''' </summary>
    Private Sub UpdateCompactLayout(collapsed As Boolean)
        Try
            If collapsed Then
                ' Only a non-positive stored height is replaced, so repeated collapses keep the
                ' first expanded height.
                If _expandedLeftHeight <= 0 Then
                    _expandedLeftHeight = Me.Height
                End If

                HideRightPanel(True)

                ' The non-client height (title bar and frame) is added because Me.Height is the
                ' outer height while the sections live in the client area.
                Dim borderHeight As Integer = Me.Height - Me.ClientSize.Height
                Dim menuHeight As Integer = If(mnuMain Is Nothing, 0, mnuMain.Height)
                Dim bodyPadding As Integer = If(pnlLeftBody Is Nothing, 0, pnlLeftBody.Padding.Top + pnlLeftBody.Padding.Bottom)
                Dim headerHeight As Integer = GetVisibleHeight(pnlLeftHeader)
                Dim numberHeight As Integer = GetVisibleHeight(_numberPanel)
                Dim statusHeight As Integer = GetVisibleHeight(_statusBannerPanel)
                Dim bannerHeight As Integer = GetVisibleHeight(_callBannerPanel)
                Dim secondLineHeight As Integer = GetVisibleHeight(_secondLinePanel)
                Dim dialpadTopHeight As Integer = GetVisibleHeight(_dialpadTogglePanel)
                Dim callBarHeight As Integer = GetVisibleHeight(_callBarPanel)

                ' Example: menu 24, header 40, padding 8, number 50, call bar 60, ScalePx(6) as 6
                ' and border 39, with every other section hidden, gives 227.
                Dim target As Integer = menuHeight + headerHeight + bodyPadding + numberHeight + statusHeight + bannerHeight + secondLineHeight + dialpadTopHeight + callBarHeight + ScalePx(6) + borderHeight
                If target > 0 Then
                    ' MinimumSize is raised before Height is set, so a smaller earlier minimum
                    ' cannot clamp the new height, and the user cannot drag the window shorter
                    ' than the compact layout.
                    Me.MinimumSize = New Size(Me.MinimumSize.Width, target)
                    Me.Height = target
                End If
            ElseIf _expandedLeftHeight > 0 Then
                Me.Height = _expandedLeftHeight
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Missing or hidden controls count as 0; visible ones add their top and bottom margins to
    ''' their height.
    ''' </summary>
    Private Function GetVisibleHeight(ctrl As Control) As Integer
        If ctrl Is Nothing OrElse Not ctrl.Visible Then Return 0
        Return ctrl.Height + ctrl.Margin.Top + ctrl.Margin.Bottom
    End Function

    Private Sub UpdateCallButtonState()
        ApplyCallButtonVisualState()
    End Sub

    ''' <summary>
    ''' Shows the banner only for error-like statuses, displaying the mapped text. The background is
    ''' light red for DarkRed or the call-error text and light gray otherwise, while the text color
    ''' is always dark red.
    ''' </summary>
    Private Sub UpdateStatusBanner(text As String, color As Color)
        If _statusBannerPanel Is Nothing OrElse _statusBannerLabel Is Nothing Then Return

        Dim displayText As String = MapStatusText(text)
        ' The show decision uses the raw text and color, but a blank mapped text still hides the
        ' banner.
        If Not ShouldShowStatusBanner(text, color) OrElse String.IsNullOrWhiteSpace(displayText) Then
            HideStatusBanner()
            Return
        End If

        Dim bg As Color = If(color = Color.DarkRed OrElse displayText = "Ошибка звонка",
                             Color.FromArgb(255, 235, 235),
                             Color.FromArgb(240, 240, 240))
        _statusBannerPanel.BackColor = bg
        ' Child controls get the same background, so labels inside the banner don't show as
        ' differently colored blocks.
        For Each ctrl As Control In _statusBannerPanel.Controls
            ctrl.BackColor = bg
        Next
        _statusBannerLabel.Text = displayText
        _statusBannerLabel.ForeColor = Color.FromArgb(140, 30, 30)
        _statusBannerPanel.Visible = True
    End Sub

    Private Sub HideStatusBanner()
        If _statusBannerPanel Is Nothing Then Return
        _statusBannerPanel.Visible = False
    End Sub

    ''' <summary>
    ''' Case-insensitive substring test. For example, "Registration failed" matches "failed", and
    ''' any text passed with DarkRed shows even without a keyword.
    ''' </summary>
    Private Function ShouldShowStatusBanner(text As String, color As Color) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim t As String = text.ToLower()
        If t.Contains("error") OrElse t.Contains("failed") OrElse t.Contains("reject") OrElse t.Contains("cancel") Then
            Return True
        End If
        If color = Color.DarkRed Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks run in order, so "call failed" and "call error" win over "rejected" and "cancel".
    ''' Unmatched text comes back unchanged with its casing. For example, "Call cancelled by user"
    ''' maps to the cancelled label.
    ''' </summary>
    Private Function MapStatusText(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""
        Dim t As String = text.ToLower()
        If t.Contains("call failed") OrElse t.Contains("call error") Then Return "Ошибка звонка"
        If t.Contains("reg failed") Then Return "Ошибка регистрации"
        If t.Contains("rejected") Then Return "Отклонено"
        If t.Contains("cancel") Then Return "Отменено"
        Return text
    End Function

    ''' <summary>
    ''' Prefers the SIP user once registered, then the chat service username, and finally a fixed
    ''' fallback label.
    ''' </summary>
    Private Function GetAccountDisplayText() As String
        If _isRegistered AndAlso Not String.IsNullOrWhiteSpace(_sipUser) Then
            Return _sipUser
        End If
        If _chatService IsNot Nothing AndAlso Not String.IsNullOrEmpty(_chatService.CurrentUsername) Then
            Return _chatService.CurrentUsername
        End If
        Return "Аккаунт"
    End Function

    Private Sub UpdateAccountLabel()
        If _accountLabel Is Nothing Then Return
        _accountLabel.Text = GetAccountDisplayText()
    End Sub

    Private Sub UpdateAccountDot(color As Color)
        If _accountDot Is Nothing Then Return
        _accountDot.BackColor = color
    End Sub

    ''' <summary>
    ''' The ellipse is inset by 1 px so its outline stays inside the client area; controls with zero
    ''' size are skipped because a region needs a positive size.
    ''' </summary>
    Private Sub ApplyCircularRegion(ctrl As Control)
        If ctrl Is Nothing OrElse ctrl.Width <= 0 OrElse ctrl.Height <= 0 Then Return
        Dim path As New System.Drawing.Drawing2D.GraphicsPath()
        path.AddEllipse(0, 0, ctrl.Width - 1, ctrl.Height - 1)
        ctrl.Region = New Region(path)
    End Sub

    ''' <summary>
    ''' The flag is set only after all three steps succeed. The empty state is built last so it can
    ''' read the list's item count after the list is configured.
    ''' </summary>
    Private Sub InitializeContactsView()
        Try
            If _contactsListInitialized Then Return
            If pnlViewContacts IsNot Nothing Then
                pnlViewContacts.BackColor = Color.FromArgb(245, 245, 245)
            End If
            InitializeContactsTopBar()
            InitializeContactsList()
            InitializeContactsEmptyState()
            _contactsListInitialized = True
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Moves the designer search box out of pnlViewContacts into a white padded panel. That panel
    ''' sits in the stretching column of a two-column table, next to a fixed-width add button.
    ''' </summary>
    Private Sub InitializeContactsTopBar()
        If pnlViewContacts Is Nothing OrElse txtContactsSearch Is Nothing Then Return

        Dim topBar As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 58,
            .BackColor = Color.FromArgb(245, 245, 245)
        }

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(16, 10, 16, 10),
            .BackColor = Color.FromArgb(245, 245, 245)
        }
        ' Column 0 takes all the remaining width for search, and column 1 is fixed at 44 px for
        ' the add button.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 44.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        _contactsSearchPanel = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(12, 6, 12, 6)
        }
        txtContactsSearch.Multiline = False
        txtContactsSearch.BorderStyle = BorderStyle.None
        txtContactsSearch.BackColor = Color.White
        txtContactsSearch.ForeColor = Color.FromArgb(140, 140, 140)
        ' The search box starts with placeholder text in gray; the focus handlers below swap it
        ' for real input and back.
        txtContactsSearch.Text = "Найти"
        txtContactsSearch.Dock = DockStyle.Fill
        txtContactsSearch.Margin = New Padding(0)
        AddHandler txtContactsSearch.GotFocus, AddressOf ContactsSearch_GotFocus
        AddHandler txtContactsSearch.LostFocus, AddressOf ContactsSearch_LostFocus
        _contactsSearchPanel.Controls.Add(txtContactsSearch)

        ' The button face is a single glyph from the icon font, not text.
        _contactsAddButton = New Button() With {
            .Dock = DockStyle.Fill,
            .Text = ChrW(&HE710),
            .Font = _contactsIconFont,
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(80, 80, 80),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        _contactsAddButton.FlatAppearance.BorderSize = 1
        _contactsAddButton.FlatAppearance.BorderColor = AppTheme.BorderLight
        AddHandler _contactsAddButton.Click, AddressOf ContactsAdd_Click

        layout.Controls.Add(_contactsSearchPanel, 0, 0)
        layout.Controls.Add(_contactsAddButton, 1, 0)
        topBar.Controls.Add(layout)

        pnlViewContacts.Controls.Remove(txtContactsSearch)
        pnlViewContacts.Controls.Add(topBar)
        ' Sent to the back so it is docked before the Fill list, which then starts below it.
        topBar.SendToBack()

        ' A region is a fixed pixel shape, so it is rebuilt on every resize; the direct calls
        ' cover the size the controls already have.
        AddHandler _contactsSearchPanel.SizeChanged, Sub() ApplyRoundedRegion(_contactsSearchPanel, 16)
        AddHandler _contactsAddButton.SizeChanged, Sub() ApplyRoundedRegion(_contactsAddButton, 12)
        ApplyRoundedRegion(_contactsSearchPanel, 16)
        ApplyRoundedRegion(_contactsAddButton, 12)
    End Sub

    ''' <summary>
    ''' Clears the box only while it still shows the placeholder, so a real query survives regaining
    ''' focus.
    ''' </summary>
    Private Sub ContactsSearch_GotFocus(sender As Object, e As EventArgs)
        If txtContactsSearch.Text = "Найти" Then
            txtContactsSearch.Text = ""
            txtContactsSearch.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Restores the placeholder and its gray color when the box is left empty or whitespace-only.
    ''' </summary>
    Private Sub ContactsSearch_LostFocus(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtContactsSearch.Text) Then
            txtContactsSearch.Text = "Найти"
            txtContactsSearch.ForeColor = Color.FromArgb(140, 140, 140)
        End If
    End Sub

    ''' <summary>
    ''' Each corner arc uses an r-by-r bounding square, so the visible corner radius is r/2. For
    ''' example, radius 16 rounds corners by 8 px. A radius below 1 is clamped to 1 so the arcs stay
    ''' valid.
    ''' </summary>
    Private Sub ApplyRoundedRegion(ctrl As Control, radius As Integer)
        If ctrl Is Nothing OrElse ctrl.Width <= 0 OrElse ctrl.Height <= 0 Then Return
        Dim rect As New Rectangle(0, 0, ctrl.Width, ctrl.Height)
        Dim path As New GraphicsPath()
        Dim r As Integer = Math.Max(1, radius)
        path.AddArc(rect.X, rect.Y, r, r, 180, 90)
        path.AddArc(rect.Right - r, rect.Y, r, r, 270, 90)
        path.AddArc(rect.Right - r, rect.Bottom - r, r, r, 0, 90)
        path.AddArc(rect.X, rect.Bottom - r, r, r, 90, 90)
        path.CloseFigure()
        ' Every resize lands here, so the region replaced and the path are released.
        Dim oldRegion = ctrl.Region
        ctrl.Region = New Region(path)
        oldRegion?.Dispose()
        path.Dispose()
    End Sub

    Private Sub InitializeContactsList()
        If lstContacts Is Nothing Then Return
        ' With OwnerDraw on, every row is painted by Contacts_DrawItem, and the hidden header
        ' draws nothing.
        lstContacts.OwnerDraw = True
        lstContacts.View = View.Details
        lstContacts.FullRowSelect = True
        lstContacts.HeaderStyle = ColumnHeaderStyle.None
        lstContacts.HideSelection = False
        lstContacts.MultiSelect = False
        lstContacts.BorderStyle = BorderStyle.None
        lstContacts.BackColor = Color.FromArgb(245, 245, 245)
        lstContacts.Columns.Clear()
        lstContacts.Columns.Add("Name", 260)
        lstContacts.Columns.Add("Number", 160)
        _contactsRowImages = New ImageList() With {
            .ImageSize = New Size(1, 52),
            .ColorDepth = ColorDepth.Depth8Bit
        }
        lstContacts.SmallImageList = _contactsRowImages
        AddHandler lstContacts.DrawItem, AddressOf Contacts_DrawItem
        AddHandler lstContacts.DrawSubItem, AddressOf Contacts_DrawSubItem
        AddHandler lstContacts.DrawColumnHeader, AddressOf Contacts_DrawColumnHeader
        AddHandler lstContacts.MouseMove, AddressOf Contacts_MouseMove
        AddHandler lstContacts.MouseUp, AddressOf Contacts_MouseUp
        AddHandler lstContacts.MouseLeave, AddressOf Contacts_MouseLeave
        AddHandler lstContacts.Resize, AddressOf Contacts_ListResize
        ' Called directly, with a null sender, to size the columns for the current width before
        ' any Resize event fires.
        Contacts_ListResize(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns early if the label already exists, so repeated calls add no duplicate label or
    ''' resize handler. BringToFront keeps the label above the docked list.
    ''' </summary>
    Private Sub InitializeContactsEmptyState()
        If pnlViewContacts Is Nothing OrElse _contactsEmptyLabel IsNot Nothing Then Return
        _contactsEmptyLabel = New Label() With {
            .AutoSize = True,
            .Text = "Нет контактов",
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(120, 120, 120),
            .BackColor = Color.Transparent,
            .Visible = False
        }
        pnlViewContacts.Controls.Add(_contactsEmptyLabel)
        _contactsEmptyLabel.BringToFront()
        AddHandler pnlViewContacts.Resize, AddressOf Contacts_ViewResize
        CenterContactsEmptyLabel()
        Dim shown As Integer = 0
        If lstContacts IsNot Nothing Then shown = lstContacts.Items.Count
        UpdateContactsEmptyState(shown)
    End Sub

    Private Sub Contacts_ViewResize(sender As Object, e As EventArgs)
        CenterContactsEmptyLabel()
    End Sub

    ''' <summary>
    ''' Centers the label in the panel's client area and clamps to 0 when the panel is smaller. For
    ''' example, a 400x300 panel and a 100x20 label give (150, 140).
    ''' </summary>
    Private Sub CenterContactsEmptyLabel()
        If pnlViewContacts Is Nothing OrElse _contactsEmptyLabel Is Nothing Then Return
        Dim x As Integer = (pnlViewContacts.ClientSize.Width - _contactsEmptyLabel.Width) \ 2
        Dim y As Integer = (pnlViewContacts.ClientSize.Height - _contactsEmptyLabel.Height) \ 2
        If x < 0 Then x = 0
        If y < 0 Then y = 0
        _contactsEmptyLabel.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' The label is visible only when the given count is zero, and it is recentered because its
    ''' visibility and the layout may have changed.
    ''' </summary>
    Private Sub UpdateContactsEmptyState(shownCount As Integer)
        If _contactsEmptyLabel Is Nothing Then Return
        _contactsEmptyLabel.Visible = (shownCount = 0)
        CenterContactsEmptyLabel()
    End Sub

    Private Sub Contacts_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        e.DrawDefault = False
    End Sub

    ''' <summary>
    ''' Sub-items draw nothing here; Contacts_DrawItem paints the whole row, both columns included.
    ''' </summary>
    Private Sub Contacts_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        e.DrawDefault = False
    End Sub

    ''' <summary>
    ''' Paints a full row. The background priority is selected, then hover, then the panel color.
    ''' Then come a 34 px circular avatar 12 px from the left with centered initials, a name line
    ''' above a number line, three right-aligned glyphs and an inset bottom separator.
    ''' </summary>
    Private Sub Contacts_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        e.DrawDefault = False
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim bounds As Rectangle = e.Bounds
        Dim isSelected As Boolean = e.Item.Selected
        Dim isHover As Boolean = (e.ItemIndex = _contactsHoverIndex)
        Dim panelBack As Color = If(pnlViewContacts IsNot Nothing, pnlViewContacts.BackColor, Color.FromArgb(245, 245, 245))
        Dim bg As Color = If(isSelected, AppTheme.BlueLight, If(isHover, Color.FromArgb(235, 235, 235), panelBack))
        Using bgBrush As New SolidBrush(bg)
            g.FillRectangle(bgBrush, bounds)
        End Using

        Dim name As String = e.Item.Text
        ' A row without a second sub-item shows an empty number instead of failing.
        Dim number As String = If(e.Item.SubItems.Count > 1, e.Item.SubItems(1).Text, "")
        Dim avatarSize As Integer = 34
        Dim avatarRect As New Rectangle(bounds.X + 12, bounds.Y + (bounds.Height - avatarSize) \ 2, avatarSize, avatarSize)
        Dim avatarBg As Color = If(isSelected, AppTheme.BluePrimary, Color.FromArgb(230, 242, 255))
        Using avBrush As New SolidBrush(avatarBg)
            g.FillEllipse(avBrush, avatarRect)
        End Using
        Dim initials As String = GetContactInitials(name)
        Dim initSize As SizeF = g.MeasureString(initials, _contactsAvatarFont)
        Dim initX As Single = avatarRect.X + (avatarRect.Width - initSize.Width) / 2.0F
        Dim initY As Single = avatarRect.Y + (avatarRect.Height - initSize.Height) / 2.0F
        Dim initColor As Color = If(isSelected, Color.White, AppTheme.BlueDark)
        Using initBrush As New SolidBrush(initColor)
            g.DrawString(initials, _contactsAvatarFont, initBrush, initX, initY)
        End Using

        Dim textLeft As Integer = avatarRect.Right + 12
        Dim callIcon As Char = ChrW(&HE717)
        Dim editIcon As Char = ChrW(&HE70F)
        Dim deleteIcon As Char = ChrW(&HE74D)
        Dim callSize As SizeF = g.MeasureString(callIcon, _contactsIconFont)
        Dim editSize As SizeF = g.MeasureString(editIcon, _contactsIconFont)
        Dim deleteSize As SizeF = g.MeasureString(deleteIcon, _contactsIconFont)
        ' Reserves the width of the three glyphs, two gaps and a 16 px right margin, the same
        ' layout GetContactIconBounds uses, so text ends before the icons. For example, 16 px
        ' glyphs with an 8 px gap give 48 + 16 + 16 = 80.
        Dim iconTotal As Integer = CInt(Math.Ceiling(callSize.Width + editSize.Width + deleteSize.Width + (ContactsIconSpacing * 2) + 16))
        ' The text area never drops below 10 px, even on a very narrow row.
        Dim textWidth As Integer = Math.Max(10, bounds.Width - textLeft - iconTotal)
        ' The name (y+8, 20 px) and number (y+28, 18 px) fit inside the 52 px row. EndEllipsis
        ' trims long values to the reserved width.
        Dim nameRect As New Rectangle(textLeft, bounds.Y + 8, textWidth, 20)
        Dim numberRect As New Rectangle(textLeft, bounds.Y + 28, textWidth, 18)
        Dim nameColor As Color = If(isSelected, Color.White, Color.FromArgb(30, 30, 30))
        Dim numColor As Color = If(isSelected, Color.FromArgb(200, 220, 220), Color.FromArgb(120, 120, 120))
        TextRenderer.DrawText(g, name, _contactsNameFont, nameRect, nameColor, TextFormatFlags.EndEllipsis)
        TextRenderer.DrawText(g, number, _contactsNumberFont, numberRect, numColor, TextFormatFlags.EndEllipsis)

        Dim iconColor As Color = If(isSelected, Color.WhiteSmoke, Color.FromArgb(140, 140, 140))
        Using iconBrush As New SolidBrush(iconColor)
            ' Glyph positions come from the same helper the cursor logic uses, so the hand cursor
            ' appears exactly over the painted icons.
            Dim deleteBounds As Rectangle = GetContactIconBounds(bounds, g, ContactIconType.DeleteIcon)
            Dim editBounds As Rectangle = GetContactIconBounds(bounds, g, ContactIconType.EditIcon)
            Dim callBounds As Rectangle = GetContactIconBounds(bounds, g, ContactIconType.CallIcon)
            g.DrawString(deleteIcon, _contactsIconFont, iconBrush, deleteBounds.X, deleteBounds.Y)
            g.DrawString(editIcon, _contactsIconFont, iconBrush, editBounds.X, editBounds.Y)
            g.DrawString(callIcon, _contactsIconFont, iconBrush, callBounds.X, callBounds.Y)
        End Using

        Using sepPen As New Pen(AppTheme.BorderLight)
            g.DrawLine(sepPen, bounds.X + 12, bounds.Bottom - 1, bounds.Right - 12, bounds.Bottom - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Invalidates only the old and new hover rows, not the whole list. The range checks skip
    ''' indexes that no longer exist after the item list shrinks.
    ''' </summary>
    Private Sub Contacts_MouseMove(sender As Object, e As MouseEventArgs)
        Dim hit As ListViewItem = lstContacts.GetItemAt(e.X, e.Y)
        Dim newHover As Integer = If(hit IsNot Nothing, hit.Index, -1)
        If newHover <> _contactsHoverIndex Then
            Dim oldHover As Integer = _contactsHoverIndex
            _contactsHoverIndex = newHover
            If oldHover >= 0 AndAlso oldHover < lstContacts.Items.Count Then
                lstContacts.Invalidate(lstContacts.Items(oldHover).Bounds)
            End If
            If _contactsHoverIndex >= 0 AndAlso _contactsHoverIndex < lstContacts.Items.Count Then
                lstContacts.Invalidate(lstContacts.Items(_contactsHoverIndex).Bounds)
            End If
        End If
        UpdateContactsCursor(e.Location)
    End Sub

    ''' <summary>
    ''' Repaints the last hovered row without its highlight and resets the hover index and cursor.
    ''' </summary>
    Private Sub Contacts_MouseLeave(sender As Object, e As EventArgs)
        If _contactsHoverIndex >= 0 AndAlso _contactsHoverIndex < lstContacts.Items.Count Then
            lstContacts.Invalidate(lstContacts.Items(_contactsHoverIndex).Bounds)
        End If
        _contactsHoverIndex = -1
        lstContacts.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Shows the hand cursor only when the point lies inside one of the three icon rectangles of
    ''' the row under it.
    ''' </summary>
    Private Sub UpdateContactsCursor(location As Point)
        Dim hit As ListViewItem = lstContacts.GetItemAt(location.X, location.Y)
        If hit Is Nothing Then
            lstContacts.Cursor = Cursors.Default
            Return
        End If
        Dim callBounds As Rectangle = GetContactIconBounds(hit, ContactIconType.CallIcon)
        Dim editBounds As Rectangle = GetContactIconBounds(hit, ContactIconType.EditIcon)
        Dim deleteBounds As Rectangle = GetContactIconBounds(hit, ContactIconType.DeleteIcon)
        Dim onIcon As Boolean = callBounds.Contains(location) OrElse editBounds.Contains(location) OrElse deleteBounds.Contains(location)
        lstContacts.Cursor = If(onIcon, Cursors.Hand, Cursors.Default)
    End Sub

    ''' <summary>
    ''' Outside a paint event there is no Graphics for measuring, so one is created from the list
    ''' and disposed by Using before the rectangle is returned.
    ''' </summary>
    Private Function GetContactIconBounds(item As ListViewItem, iconType As ContactIconType) As Rectangle
        If item Is Nothing Then Return Rectangle.Empty
        Using g As Graphics = lstContacts.CreateGraphics()
            Return GetContactIconBounds(item.Bounds, g, iconType)
        End Using
    End Function

    ''' <summary>
    ''' Lays the glyphs out right to left. The call glyph sits 16 px from the right edge, the edit
    ''' glyph sits ContactsIconSpacing further left and the delete glyph sits another gap beyond it,
    ''' each centered vertically. Positions are floored and sizes rounded up so each rectangle fully
    ''' covers its glyph.
    ''' </summary>
    Private Function GetContactIconBounds(bounds As Rectangle, g As Graphics, iconType As ContactIconType) As Rectangle
        Dim callIcon As Char = ChrW(&HE717)
        Dim editIcon As Char = ChrW(&HE70F)
        Dim deleteIcon As Char = ChrW(&HE74D)
        Dim callSize As SizeF = g.MeasureString(callIcon, _contactsIconFont)
        Dim editSize As SizeF = g.MeasureString(editIcon, _contactsIconFont)
        Dim deleteSize As SizeF = g.MeasureString(deleteIcon, _contactsIconFont)
        Dim x As Single = bounds.Right - callSize.Width - 16.0F
        Dim editX As Single = x - ContactsIconSpacing - editSize.Width
        Dim deleteX As Single = editX - ContactsIconSpacing - deleteSize.Width
        Dim callY As Single = bounds.Y + (bounds.Height - callSize.Height) / 2.0F
        Dim editY As Single = bounds.Y + (bounds.Height - editSize.Height) / 2.0F
        Dim deleteY As Single = bounds.Y + (bounds.Height - deleteSize.Height) / 2.0F
        Select Case iconType
            Case ContactIconType.CallIcon
                Return New Rectangle(CInt(Math.Floor(x)), CInt(Math.Floor(callY)), CInt(Math.Ceiling(callSize.Width)), CInt(Math.Ceiling(callSize.Height)))
            Case ContactIconType.EditIcon
                Return New Rectangle(CInt(Math.Floor(editX)), CInt(Math.Floor(editY)), CInt(Math.Ceiling(editSize.Width)), CInt(Math.Ceiling(editSize.Height)))
            Case ContactIconType.DeleteIcon
                Return New Rectangle(CInt(Math.Floor(deleteX)), CInt(Math.Floor(deleteY)), CInt(Math.Ceiling(deleteSize.Width)), CInt(Math.Ceiling(deleteSize.Height)))
        End Select
        ' An icon type not listed above gets an empty rectangle, which contains no point.
        Return Rectangle.Empty
    End Function

    ''' <summary>
    ''' The number column is fixed at 120 px, and the name column takes the rest minus 8 px with a
    ''' 120 px minimum. For example, a 500 px client width gives 372.
    ''' </summary>
    Private Sub Contacts_ListResize(sender As Object, e As EventArgs)
        If lstContacts Is Nothing OrElse lstContacts.Columns.Count < 2 Then Return
        Dim total As Integer = lstContacts.ClientSize.Width
        Dim numWidth As Integer = 120
        lstContacts.Columns(1).Width = numWidth
        lstContacts.Columns(0).Width = Math.Max(120, total - numWidth - 8)
        CenterContactsEmptyLabel()
    End Sub

    ''' <summary>
    ''' Picks the first non-blank number in the order mobile, work, internal, or empty if all are
    ''' blank.
    ''' </summary>
    Private Function GetPrimaryNumber(c As PhonebookContact) As String
        If c Is Nothing Then Return ""
        If Not String.IsNullOrWhiteSpace(c.Mobile) Then Return c.Mobile
        If Not String.IsNullOrWhiteSpace(c.Work) Then Return c.Work
        If Not String.IsNullOrWhiteSpace(c.Internal) Then Return c.Internal
        Return ""
    End Function

    ''' <summary>
    ''' The caller must pass an already lowercased filter; only contact fields are lowercased here.
    ''' Null fields act as empty, and a blank filter matches every non-null contact.
    ''' </summary>
    Private Function ContactMatchesFilter(c As PhonebookContact, filterLower As String) As Boolean
        If c Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(filterLower) Then Return True
        If If(c.Name, "").ToLower().Contains(filterLower) Then Return True
        Dim mobileMatch = If(c.Mobile, "").ToLower().Contains(filterLower)
        Dim workMatch = If(c.Work, "").ToLower().Contains(filterLower)
        Dim internalMatch = If(c.Internal, "").ToLower().Contains(filterLower)
        Return mobileMatch OrElse workMatch OrElse internalMatch
    End Function

    ''' <summary>
    ''' One word gives its first letter, and more words give the first letters of the first and last
    ''' words. For example, " anna  maria smith " becomes "AS". Only spaces split words.
    ''' </summary>
    Private Function GetContactInitials(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "?"
        Dim parts As String() = name.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 1 Then
            Return parts(0).Substring(0, Math.Min(1, parts(0).Length)).ToUpperInvariant()
        End If
        Dim first As Char = parts(0)(0)
        Dim last As Char = parts(parts.Length - 1)(0)
        Return (first & last).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Called off the UI thread, it reposts itself with BeginInvoke and returns before the list
    ''' changes, so the sequence is enumerated later on the UI thread. It then replaces _contacts
    ''' and refreshes, using an empty filter when keepFilter is False.
    ''' </summary>
    Private Sub ApplyContactsList(contacts As IEnumerable(Of PhonebookContact), Optional keepFilter As Boolean = True)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() ApplyContactsList(contacts, keepFilter)))
            Return
        End If
        _contacts.Clear()
        If contacts IsNot Nothing Then
            For Each c In contacts
                _contacts.Add(c)
            Next
        End If
        Dim filter As String = ""
        If keepFilter AndAlso txtContactsSearch IsNot Nothing Then filter = txtContactsSearch.Text
        RefreshContactsList(filter)
    End Sub

    ''' <summary>
    ''' Shows an information message and returns False when there is no chat service or it is not
    ''' logged in; callers continue only on True.
    ''' </summary>
    Private Function EnsureContactsLoggedIn() As Boolean
        If _chatService Is Nothing OrElse Not _chatService.IsLoggedIn Then
            MessageBox.Show("Сначала войдите в систему.", "Контакты", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

End Class
