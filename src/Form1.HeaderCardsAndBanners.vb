' Builds the two header cards, the presence status menu, and the panels stacked at the top of
' pnlLeftBody: the phone-number field, the status banner, the in-call banner and the second-line
' dialer. Both cards share one layout: a padded panel holding a three-column table of dot, bold
' label and chevron, with rounded or circular regions reapplied whenever a size changes. The
' status menu is built lazily the first time it is opened, and its check marks are resynced with
' _presenceStatus on every open. Each Initialize method returns early unless pnlLeftBody exists
' and its own field is still Nothing, so a repeat call adds nothing. PerformLogout tears down the
' chat connection and registration, blanks the stored credentials and refreshes the registration
' display.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stays Nothing until InitializeMainNumberPanel builds the panel; once set, later calls to
    ''' that method return early.
    ''' </summary>
    Private _numberPanel As Panel
    Private _statusChevron As Label
    Private _accountChevron As Label
    ''' <summary>
    ''' Kept so ShowStatusMenu can still anchor the menu when it is passed Nothing.
    ''' </summary>
    Private _statusCard As Panel
    Private _accountDot As Panel
    ''' <summary>
    ''' Nothing until EnsureStatusMenu first runs; that method uses a non-Nothing value to skip
    ''' rebuilding the items and re-attaching their handlers.
    ''' </summary>
    Private _statusMenu As ContextMenuStrip
    Private _statusItemOnline As ToolStripMenuItem
    Private _statusItemAway As ToolStripMenuItem
    Private _statusItemOffline As ToolStripMenuItem
    ''' <summary>
    ''' Created hidden by InitializeStatusBanner; a non-Nothing panel stops the banner from being
    ''' built twice.
    ''' </summary>
    Private _statusBannerPanel As Panel
    Private _statusBannerLabel As Label
    Private _statusBannerClose As Label
    ''' <summary>
    ''' Created hidden by InitializeCallBanner; the label and button fields below are only valid
    ''' after that call.
    ''' </summary>
    Private _callBannerPanel As Panel
    Private _callBannerNumber As Label
    Private _callBannerStatus As Label
    Private _callBannerButtons As FlowLayoutPanel
    Private _btnBannerHangup As Button
    Private _btnBannerTransfer As Button
    ''' <summary>
    ''' Created hidden by InitializeSecondLinePanel; the same non-Nothing guard applies.
    ''' </summary>
    Private _secondLinePanel As Panel
    Private _secondLineInput As TextBox
    Private _secondLineButton As Button
    Private _secondLineLabel As Label

    ' Builds a registration status card with an online dot and chevron for the UI.
    ' Handles clicks to show the status menu.
    Private Function BuildStatusCard() As Panel
        Dim card As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = AppTheme.BackgroundLight,
            .Padding = New Padding(ScalePx(10), 0, ScalePx(10), 0),
            .Margin = New Padding(ScalePx(4), 0, ScalePx(4), 0),
            .Cursor = Cursors.Default
        }

        ' Three columns, with the outer two AutoSize and the middle one at 100 percent, so the dot
        ' and chevron keep their natural widths and the status label takes whatever width remains.
        Dim layoutTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .BackColor = AppTheme.BackgroundLight
        }
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' The dot is an existing designer control that is restyled here and then moved into the
        ' table below. With Anchor set to None, it stays centred in its cell.
        pnlOnlineDot.Size = New Size(ScalePx(8), ScalePx(8))
        pnlOnlineDot.Margin = New Padding(ScalePx(2), 0, ScalePx(6), 0)
        pnlOnlineDot.Anchor = AnchorStyles.None
        ' A region is computed for one size only, so it must be rebuilt on every resize; otherwise
        ' the dot would be clipped to a stale circle.
        AddHandler pnlOnlineDot.SizeChanged, Sub()
                                                 ApplyCircularRegion(pnlOnlineDot)
                                             End Sub
        ' Applied once immediately, because SizeChanged will not fire unless the size changes
        ' again after this point.
        ApplyCircularRegion(pnlOnlineDot)

        ' AutoSize lets the middle percent column hold the label at its text width, and Anchor
        ' Left keeps it flush against the dot.
        lblRegStatus.AutoSize = True
        lblRegStatus.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        lblRegStatus.ForeColor = Color.FromArgb(60, 60, 60)
        lblRegStatus.Anchor = AnchorStyles.Left

        ' The chevron is a single glyph from the Segoe MDL2 Assets icon font. The hand cursor
        ' marks it as clickable, while the card itself keeps the default cursor.
        _statusChevron = New Label() With {
            .AutoSize = True,
            .Text = ChrW(&HE70D),
            .Font = New Font("Segoe MDL2 Assets", 11.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(140, 140, 140),
            .Margin = New Padding(ScalePx(6), 0, ScalePx(2), 0),
            .Anchor = AnchorStyles.Right,
            .Cursor = Cursors.Hand
        }

        layoutTable.Controls.Add(pnlOnlineDot, 0, 0)
        layoutTable.Controls.Add(lblRegStatus, 1, 0)
        layoutTable.Controls.Add(_statusChevron, 2, 0)
        card.Controls.Add(layoutTable)

        ' The rounded corner radius is recomputed whenever the card resizes. The direct call after
        ' the handlers covers the card's current size.
        AddHandler card.SizeChanged, Sub() ApplyRoundedRegion(card, ScalePx(14))
        ' Both the card background and the chevron open the menu anchored to the card, so it drops
        ' down from the card's bottom-left corner wherever the click landed.
        AddHandler card.Click, Sub() ShowStatusMenu(card)
        AddHandler _statusChevron.Click, Sub() ShowStatusMenu(card)
        ApplyRoundedRegion(card, ScalePx(14))
        ' Saved for the fallback in ShowStatusMenu.
        _statusCard = card
        Return card
    End Function

    ' This function creates a UI panel showing account information with a colored status dot and chevron.
    ' It sets up layout, colors, text, and keeps the rounded corners in step with the card size.
    ' It uses helper functions to style the dot and rounded corners.
    Private Function BuildAccountCard() As Panel
        Dim card As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = AppTheme.BackgroundLight,
            .Padding = New Padding(ScalePx(10), 0, ScalePx(10), 0),
            .Margin = New Padding(ScalePx(4), 0, ScalePx(4), 0),
            .Cursor = Cursors.Hand
        }

        ' Uses the same dot, label and chevron column layout as the status card, so both header
        ' cards line up.
        Dim layoutTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .BackColor = AppTheme.BackgroundLight
        }
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Starts with the OfflineDot colour. Unlike the status card, this dot is created here
        ' rather than taken from the designer.
        _accountDot = New Panel() With {
            .Size = New Size(ScalePx(8), ScalePx(8)),
            .BackColor = AppTheme.OfflineDot,
            .Margin = New Padding(ScalePx(2), 0, ScalePx(6), 0),
            .Anchor = AnchorStyles.None
        }
        ' Keep the dot's circular region in step with its size.
        AddHandler _accountDot.SizeChanged, Sub() ApplyCircularRegion(_accountDot)
        ApplyCircularRegion(_accountDot)

        ' Docked to fill its percent column with AutoEllipsis on, so a long account name is cut
        ' off with an ellipsis instead of pushing the chevron out of view.
        _accountLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .AutoEllipsis = True,
            .Text = GetAccountDisplayText()
        }

        _accountChevron = New Label() With {
            .AutoSize = True,
            .Text = ChrW(&HE70D),
            .Font = New Font("Segoe MDL2 Assets", 11.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(140, 140, 140),
            .Margin = New Padding(ScalePx(6), 0, ScalePx(2), 0),
            .Anchor = AnchorStyles.Right,
            .Cursor = Cursors.Hand
        }

        ' Column indexes 0, 1 and 2 match the AutoSize, Percent, AutoSize styles set above.
        layoutTable.Controls.Add(_accountDot, 0, 0)
        layoutTable.Controls.Add(_accountLabel, 1, 0)
        layoutTable.Controls.Add(_accountChevron, 2, 0)
        card.Controls.Add(layoutTable)

        ' Same rounding as the status card. This card has no Click handler attached here.
        AddHandler card.SizeChanged, Sub() ApplyRoundedRegion(card, ScalePx(14))
        ApplyRoundedRegion(card, ScalePx(14))
        Return card
    End Function

    ' Make sure the status menu is set up with its items, icons, and event handlers.
    ' If it's already set up, this does nothing.
    ' Also updates the checkmarks on the menu items to match the current status.
    Private Sub EnsureStatusMenu()
        ' Guards against duplicates: running the code below twice would add a second set of items
        ' and attach every click handler twice.
        If _statusMenu IsNot Nothing Then
            Return
        End If

        ' The image margin is kept because each item carries a coloured dot image. The check
        ' margin is turned off, so checked items are not given a separate check column.
        _statusMenu = New ContextMenuStrip() With {
            .ShowImageMargin = True,
            .ShowCheckMargin = False
        }
        ' Menu drawing is delegated to ModernMenuRenderer.
        _statusMenu.Renderer = New ModernMenuRenderer()

        ' Build status menu entries for presence selection.
        _statusItemOnline = New ToolStripMenuItem("Онлайн")
        _statusItemAway = New ToolStripMenuItem("Отошел")
        _statusItemOffline = New ToolStripMenuItem("Оффлайн")
        ' Attach status dot icons so presence is visually obvious.
        _statusItemOnline.Image = CreateStatusDot(AppTheme.GreenSuccess)
        _statusItemAway.Image = CreateStatusDot(AppTheme.OrangeWarning)
        _statusItemOffline.Image = CreateStatusDot(AppTheme.OfflineDot)
        ' With scaling set to None, each dot bitmap is shown at the pixel size CreateStatusDot
        ' drew it, instead of being stretched to the strip's image size.
        _statusItemOnline.ImageScaling = ToolStripItemImageScaling.None
        _statusItemAway.ImageScaling = ToolStripItemImageScaling.None
        _statusItemOffline.ImageScaling = ToolStripItemImageScaling.None
        ' Right padding widens each item so the text does not sit against the menu's right edge.
        Dim statusTextPadding As Integer = ScalePx(18)
        _statusItemOnline.Padding = New Padding(0, 0, statusTextPadding, 0)
        _statusItemAway.Padding = New Padding(0, 0, statusTextPadding, 0)
        _statusItemOffline.Padding = New Padding(0, 0, statusTextPadding, 0)
        AddHandler _statusItemOnline.Click, AddressOf onlineMenuItem_Click
        AddHandler _statusItemAway.Click, AddressOf awayMenuItem_Click
        AddHandler _statusItemOffline.Click, AddressOf offlineMenuItem_Click

        ' Item order is Online, Away, a separator, then Offline.
        Dim separator As New ToolStripSeparator()
        _statusMenu.Items.AddRange(New ToolStripItem() {_statusItemOnline, _statusItemAway, separator, _statusItemOffline})
        ' Sets the initial checks. ShowStatusMenu calls this again on every open, because later
        ' calls to EnsureStatusMenu return before reaching this line.
        UpdateStatusMenuChecks()
    End Sub

    ''' <summary>
    ''' Sets at most one check: whichever item matches _presenceStatus. If the status matches none
    ''' of the three values, all items end up unchecked.
    ''' </summary>
    Private Sub UpdateStatusMenuChecks()
        ' Returns early when the menu has not been built yet, so callers can use this safely
        ' before the first open.
        If _statusItemOnline Is Nothing OrElse _statusItemOffline Is Nothing Then
            Return
        End If

        ' Keep the checked state aligned with the current presence status.
        _statusItemOnline.Checked = (_presenceStatus = PresenceStatus.Online)
        ' Away has its own null check because the guard above only tests Online and Offline.
        If _statusItemAway IsNot Nothing Then
            _statusItemAway.Checked = (_presenceStatus = PresenceStatus.Away)
        End If
        _statusItemOffline.Checked = (_presenceStatus = PresenceStatus.Offline)
    End Sub


    Private Sub ShowStatusMenu(anchorControl As Control)
        Try
            EnsureStatusMenu()
            UpdateStatusMenuChecks()

            ' If anchorControl is Nothing, the saved status card is used instead. If both are
            ' Nothing, no menu is shown.
            Dim target As Control = If(anchorControl, _statusCard)
            If target Is Nothing Then
                Return
            End If

            ' The point is in the target's own coordinates, so (0, Height) is its bottom-left
            ' corner. For example, on a card 40 pixels tall the menu opens at (0, 40), directly
            ' beneath it.
            _statusMenu.Show(target, New Point(0, target.Height))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Any exception is caught and discarded. If DisconnectChat or DoUnregister throws, the
    ''' credential fields below are left as they were and the status display is not refreshed.
    ''' </summary>
    Friend Sub PerformLogout()
        Try
            ' Drop all connections and clear credentials on logout.
            DisconnectChat()
            ' Both teardown calls run before the fields are blanked, while the stored server, user
            ' and password values are still present.
            DoUnregister()

            ' Both the SIP credentials and the session copies are set to empty strings rather than
            ' Nothing.
            _sipUser = ""
            _sipPassword = ""
            _sipServer = ""

            _sessionServer = ""
            _sessionUsername = ""
            _sessionPassword = ""

            ' The flag is cleared before UpdateRegistrationStatus runs, so the refreshed display
            ' reflects the logged-out state.
            _isChatLoggedIn = False
            UpdateRegistrationStatus()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new square bitmap for each call. The three menu items each receive their own image
    ''' from this function.
    ''' </summary>
    Private Function CreateStatusDot(dotColor As Color) As Image
        ' Render a small colored dot icon for status menu items.
        Dim dotSize As Integer = ScalePx(10)
        ' Enforces a floor of 8 pixels. For example, if ScalePx(10) returned 6, the dot would
        ' still be drawn at 8 by 8.
        If dotSize < 8 Then
            dotSize = 8
        End If

        Dim bmp As New Bitmap(dotSize, dotSize)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Clearing to Transparent leaves the corners outside the circle see-through, so only
            ' the dot shows against the menu background.
            g.Clear(Color.Transparent)
            Using dotBrush As New SolidBrush(dotColor)
                ' The width and height are dotSize - 1 because the ellipse's bounds include its
                ' right and bottom edges. For dotSize 10 it spans pixels 0 to 9, fitting inside
                ' the bitmap.
                g.FillEllipse(dotBrush, 0, 0, dotSize - 1, dotSize - 1)
            End Using
        End Using

        Return bmp
    End Function

    Private Sub InitializeMainNumberPanel()
        ' Needs both the host panel and the existing number text box; a non-Nothing _numberPanel
        ' means the work is already done.
        If pnlLeftBody Is Nothing OrElse txtNumber Is Nothing OrElse _numberPanel IsNot Nothing Then
            Return
        End If

        ' Docked to the top of pnlLeftBody like the banners below. Where the Top-docked panels end
        ' up relative to each other depends on the order the Initialize methods add them.
        _numberPanel = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(48),
            .BackColor = Color.White,
            .Padding = New Padding(ScalePx(10), ScalePx(6), ScalePx(10), ScalePx(6))
        }

        ' A single percent cell lets the text box fill the padded panel's inner area.
        Dim inputLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 1,
            .BackColor = Color.White
        }
        inputLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        inputLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Fold the existing number input row into a rounded panel.
        txtNumber.Multiline = False
        txtNumber.BorderStyle = BorderStyle.None
        txtNumber.BackColor = Color.White
        txtNumber.Font = New Font("Segoe UI", 12.0F, FontStyle.Regular)
        txtNumber.TextAlign = HorizontalAlignment.Center
        txtNumber.Dock = DockStyle.Fill
        txtNumber.Margin = New Padding(0)

        ' Adding txtNumber here moves it out of its previous parent, because a WinForms control
        ' can have only one parent.
        inputLayout.Controls.Add(txtNumber, 0, 0)
        _numberPanel.Controls.Add(inputLayout)
        ' Inner controls are repositioned on resize. The rounded region below uses the radius
        ' ScalePx(12).
        AddHandler _numberPanel.SizeChanged, Sub() PositionPhoneControls()

        ApplyRoundedRegion(_numberPanel, ScalePx(12))
        ' Added to pnlLeftBody only after the region is applied, so the panel is already rounded
        ' when it is laid out.
        pnlLeftBody.Controls.Add(_numberPanel)

        ' The old number row is hidden rather than removed, since its text box now lives inside
        ' the new panel.
        If pnlNumberLine IsNot Nothing Then
            pnlNumberLine.Visible = False
        End If
    End Sub

    Private Sub InitializeStatusBanner()
        ' Runs once; a second call finds _statusBannerPanel already set and returns.
        If pnlLeftBody Is Nothing OrElse _statusBannerPanel IsNot Nothing Then
            Return
        End If

        ' Create a hidden red status banner.
        _statusBannerPanel = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(24),
            .BackColor = Color.FromArgb(255, 235, 235),
            .Visible = False,
            .Padding = New Padding(ScalePx(10), 0, ScalePx(10), 0)
        }

        ' Lay out the label and close button to keep the banner on one line.
        Dim layoutTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = _statusBannerPanel.BackColor
        }
        ' The message column takes all remaining width and the close glyph column takes its
        ' natural width, keeping both on one line.
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Text starts empty; something else must fill it in and show the panel, since it is
        ' created with Visible set to False.
        _statusBannerLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(140, 30, 30),
            .Text = ""
        }

        ' The close control is a Label with a hand cursor, not a Button, so it has no button
        ' border and blends into the banner.
        _statusBannerClose = New Label() With {
            .AutoSize = True,
            .Text = "×",
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(120, 120, 120),
            .Margin = New Padding(ScalePx(6), 0, 0, 0),
            .Cursor = Cursors.Hand,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Anchor = AnchorStyles.Right
        }
        ' Manually dismiss the status banner.
        AddHandler _statusBannerClose.Click, Sub()
                                                 HideStatusBanner()
                                             End Sub

        layoutTable.Controls.Add(_statusBannerLabel, 0, 0)
        layoutTable.Controls.Add(_statusBannerClose, 1, 0)
        _statusBannerPanel.Controls.Add(layoutTable)

        ' Added hidden, so it takes no space in the Top docking until it is made visible.
        pnlLeftBody.Controls.Add(_statusBannerPanel)
    End Sub

    Private Sub InitializeCallBanner()
        ' Runs once; the buttons and labels are created only the first time this method runs.
        If pnlLeftBody Is Nothing OrElse _callBannerPanel IsNot Nothing Then
            Return
        End If

        ' Build an in-call banner that shows the number and live status text.
        _callBannerPanel = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(54),
            .BackColor = Color.White,
            .Padding = New Padding(ScalePx(4), ScalePx(6), ScalePx(4), ScalePx(6)),
            .Visible = False
        }

        ' The left percent column holds the number and status stack; the right AutoSize column
        ' takes the exact width of the button row.
        Dim layoutTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White
        }
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim stack As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = Color.White,
            .Margin = New Padding(0)
        }
        ' Splits the stack's height 60/40 between the number and the status line. For example, an
        ' inner height of 40 pixels gives the rows 24 and 16 pixels.
        stack.RowStyles.Add(New RowStyle(SizeType.Percent, 60.0F))
        stack.RowStyles.Add(New RowStyle(SizeType.Percent, 40.0F))

        ' Show the number and the current call status on two stacked lines.
        _callBannerNumber = New Label() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 30, 30),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "",
            .Margin = New Padding(0),
            .Cursor = Cursors.Hand
        }
        ' The number line has a hand cursor and its own click handler, separate from the buttons.
        AddHandler _callBannerNumber.Click, AddressOf CallNumberLabel_Click

        _callBannerStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(120, 120, 120),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = ""
        }

        ' Row 0 holds the number and row 1 holds the status text, matching the 60 and 40 percent
        ' rows.
        stack.Controls.Add(_callBannerNumber, 0, 0)
        stack.Controls.Add(_callBannerStatus, 0, 1)

        ' Place the call control buttons inside a flow panel for easy resizing.
        _callBannerButtons = New FlowLayoutPanel() With {
            .Dock = DockStyle.Right,
            .AutoSize = True,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        ' Only END uses the danger colour. The other four buttons share one light grey style, set
        ' through BuildBannerButton.
        _btnBannerHangup = BuildBannerButton("END", AppTheme.RedDanger, Color.White)
        _btnBannerMute = BuildBannerButton("MUTE", Color.FromArgb(245, 245, 245), Color.FromArgb(80, 80, 80))
        _btnBannerHold = BuildBannerButton("HOLD", Color.FromArgb(245, 245, 245), Color.FromArgb(80, 80, 80))
        _btnBannerConference = BuildBannerButton("CONF", Color.FromArgb(245, 245, 245), Color.FromArgb(80, 80, 80))
        _btnBannerTransfer = BuildBannerButton("XFER", Color.FromArgb(245, 245, 245), Color.FromArgb(80, 80, 80))

        ' Hang-up goes to a named handler. The other buttons use lambdas that ignore the click
        ' arguments and call the matching toggle or transfer method.
        AddHandler _btnBannerHangup.Click, AddressOf BannerHangup_Click
        AddHandler _btnBannerMute.Click, Sub()
                                             ToggleMuteAsync()
                                         End Sub
        AddHandler _btnBannerHold.Click, Sub()
                                             ToggleHold()
                                         End Sub
        AddHandler _btnBannerConference.Click, Sub()
                                                   ToggleConference()
                                               End Sub
        AddHandler _btnBannerTransfer.Click, Sub()
                                                 InitiateTransferAsync()
                                             End Sub

        ' Hide the conference button.
        _btnBannerConference.Visible = False
        ' With WrapContents off and AutoSize on, the buttons stay in one left-to-right row whose
        ' width sets the AutoSize column. The hidden CONF button takes no space in that row.
        _callBannerButtons.Controls.AddRange(New Control() {_btnBannerHangup, _btnBannerMute, _btnBannerHold, _btnBannerConference, _btnBannerTransfer})

        layoutTable.Controls.Add(stack, 0, 0)
        layoutTable.Controls.Add(_callBannerButtons, 1, 0)
        _callBannerPanel.Controls.Add(layoutTable)

        ' Like the status banner, this panel starts hidden and takes no space until shown.
        pnlLeftBody.Controls.Add(_callBannerPanel)
    End Sub

    Private Sub InitializeSecondLinePanel()
        ' Runs once; the guard keeps the Enter-key and button handlers from being attached twice.
        If pnlLeftBody Is Nothing OrElse _secondLinePanel IsNot Nothing Then
            Return
        End If

        ' Build a compact secondary-line dialer that can place a call without replacing the primary call.
        _secondLinePanel = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(38),
            .Padding = New Padding(ScalePx(10), ScalePx(4), ScalePx(10), 0),
            .BackColor = Color.White,
            .Visible = False
        }

        ' The label and button columns size to fit, and the text box column stretches to fill the
        ' rest.
        Dim layoutTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .BackColor = Color.White
        }
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layoutTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        layoutTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' The top margin pushes the label text down so it lines up with the text box and button,
        ' which sit lower in the auto-sized row.
        _secondLineLabel = New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .Text = "2-я линия",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 6, ScalePx(6), 0)
        }

        _secondLineInput = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        }
        _secondLineInput.BorderStyle = BorderStyle.FixedSingle
        _secondLineInput.Margin = New Padding(0, 2, ScalePx(6), 0)

        ' A flat style with zero border size (set just below) leaves only the green fill visible.
        _secondLineButton = New Button() With {
            .Text = "CALL",
            .BackColor = AppTheme.GreenSuccess,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(ScalePx(56), ScalePx(26)),
            .Margin = New Padding(0, 2, 0, 0),
            .Cursor = Cursors.Hand
        }
        _secondLineButton.FlatAppearance.BorderSize = 0
        ' Place a secondary call when the user clicks the 2-я линия button.
        AddHandler _secondLineButton.Click, Sub()
                                                CallSecondLineFromBanner()
                                            End Sub
        ' Place a secondary call when the user presses Enter in the 2-я линия field.
        AddHandler _secondLineInput.KeyDown, AddressOf CallSecondLineInput_KeyDown

        ' Column order is label, input, button, matching the AutoSize, Percent, AutoSize styles.
        layoutTable.Controls.Add(_secondLineLabel, 0, 0)
        layoutTable.Controls.Add(_secondLineInput, 1, 0)
        layoutTable.Controls.Add(_secondLineButton, 2, 0)
        _secondLinePanel.Controls.Add(layoutTable)

        ' Added hidden, like the two banners.
        pnlLeftBody.Controls.Add(_secondLinePanel)
    End Sub

End Class
