' Builds the outbound-calling view of the form and keeps its campaign controls in line with the
' selected campaign. InitializeOutboundView runs once: it calls the five Build functions, which
' create the controls and store many of them in form fields that other code fills in later, then
' stacks the results in one column. It adds the view hidden to pnlRightContent and calls
' UpdateOutboundOperatorState last. UpdateOutboundModeLabel and UpdateOutboundCampaignControls
' later rewrite the header from an OutboundCampaign, and CanManageOutboundCampaign decides from
' the chat service's role whether pause and resume may be offered.
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub InitializeOutboundView()
        ' The flag is set before pnlRightContent is checked, so a first call made while
        ' pnlRightContent is Nothing still marks the view as initialized, and later calls return
        ' here without building anything.
        If _outboundViewInitialized Then Return
        _outboundViewInitialized = True
        If pnlRightContent Is Nothing Then Return

        ' The inner layout is docked Top and auto-sized, so it keeps its natural height; when that
        ' is taller than the right pane, AutoScroll on this Fill-docked panel adds a scrollbar
        ' instead of squeezing the sections.
        pnlViewOutbound = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .AutoScroll = True
        }

        Dim outboundLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(ScalePx(16), 0, ScalePx(16), ScalePx(8))
        }
        ' One AutoSize row for each of the five panels and the status line added at rows 0 to 5.
        ' Keep RowCount, this loop and the Controls.Add rows in step.
        For i = 0 To 5
            outboundLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        Dim headerPanel = BuildOutboundHeaderPanel()
        Dim contactPanel = BuildOutboundContactPanel()
        Dim historyPanel = BuildOutboundHistoryPanel()
        Dim actionsPanel = BuildOutboundActionsPanel()
        Dim wrapupPanel = BuildOutboundWrapupPanel()

        ' The status line starts empty and is auto-sized, so it takes almost no height until other
        ' code writes a message into it.
        _outboundStatusLabel = New Label() With {
            .AutoSize = True,
            .ForeColor = Color.DimGray,
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Italic),
            .Margin = New Padding(0),
            .Text = ""
        }

        ' Rows follow the row argument, not the order of the Dim lines above: the status line sits
        ' at row 4, between the action buttons and the wrap-up form.
        outboundLayout.Controls.Add(headerPanel, 0, 0)
        outboundLayout.Controls.Add(contactPanel, 0, 1)
        outboundLayout.Controls.Add(historyPanel, 0, 2)
        outboundLayout.Controls.Add(actionsPanel, 0, 3)
        outboundLayout.Controls.Add(_outboundStatusLabel, 0, 4)
        outboundLayout.Controls.Add(wrapupPanel, 0, 5)

        pnlViewOutbound.Controls.Add(outboundLayout)
        ' BuildOutboundWrapupPanel has already created the save button and placed it, so this call
        ' returns at its guard here; both places check for Nothing, so the Click handler is
        ' attached only once.
        EnsureOutboundSaveBar()
        pnlRightContent.Controls.Add(pnlViewOutbound)
        pnlViewOutbound.Visible = False
        ' Runs after every builder has assigned its fields, so anything it reads from the header
        ' labels already exists.
        UpdateOutboundOperatorState()
    End Sub

    ''' <summary>
    ''' Creates the save button lazily and only once, with the same look and handler as the copy in
    ''' BuildOutboundWrapupPanel; it adds the button to no container, and the wrap-up panel's action
    ''' flow is where the button is placed.
    ''' </summary>
    Private Sub EnsureOutboundSaveBar()
        If _outboundSaveButton IsNot Nothing Then Return
        _outboundSaveButton = New Button() With {
            .Text = "Сохранить",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.BluePrimary,
            .ForeColor = Color.White,
            .Enabled = True,
            .Cursor = Cursors.Hand
        }
        ' With a flat style, a zero border removes the outline, and setting the hover and pressed
        ' colours keeps the shading within the theme's blues.
        _outboundSaveButton.FlatAppearance.BorderSize = 0
        _outboundSaveButton.FlatAppearance.MouseOverBackColor = AppTheme.BlueDark
        _outboundSaveButton.FlatAppearance.MouseDownBackColor = AppTheme.BlueDark
        AddHandler _outboundSaveButton.Click, AddressOf OutboundSave_Click
    End Sub

    ''' <summary>
    ''' Header grid: column 0 auto-sizes to the caption, column 1 takes the rest of the width for
    ''' the campaign list, column 2 auto-sizes to the refresh button, and rows 1 to 6 each span all
    ''' three columns.
    ''' </summary>
    Private Function BuildOutboundHeaderPanel() As Panel
        Dim panel As New Panel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(0, 0, 0, ScalePx(4))
        }

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 3,
            .RowCount = 7
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' A 100 percent column takes whatever width the two AutoSize columns leave, so the combo
        ' stretches and the refresh button stays at the right edge.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        For i = 0 To 6
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        Dim campaignLabel As New Label() With {
            .AutoSize = True,
            .Text = "Кампания",
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .ForeColor = AppTheme.BluePrimary,
            .Margin = New Padding(0, 4, ScalePx(6), 0)
        }

        _outboundCampaignSelect = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' SelectedIndexChanged also fires when code changes the selection, so filling or
        ' reselecting the list from code runs OutboundCampaignChanged as well.
        AddHandler _outboundCampaignSelect.SelectedIndexChanged, AddressOf OutboundCampaignChanged

        ' The text is a single glyph from the Segoe MDL2 Assets icon font set on this button, so
        ' it shows as an icon only with that font.
        _outboundRefreshButton = New Button() With {
            .Text = ChrW(&HE72C),
            .Width = ScalePx(28),
            .Height = ScalePx(24),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.WhiteSmoke,
            .ForeColor = AppTheme.BluePrimary,
            .Font = New Font("Segoe MDL2 Assets", 10.0F),
            .Cursor = Cursors.Hand
        }
        _outboundRefreshButton.FlatAppearance.BorderSize = 0
        ' A lambda wraps the parameterless handler and drops sender and args; because it is an
        ' anonymous lambda, it cannot be detached later with RemoveHandler and AddressOf.
        AddHandler _outboundRefreshButton.Click, Sub() OutboundRefreshButton_Click()

        Dim modePanel As New FlowLayoutPanel() With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0, ScalePx(2), 0, 0)
        }

        _outboundModeLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Italic),
            .ForeColor = Color.Gray,
            .Margin = New Padding(0, 2, ScalePx(10), 0)
        }

        _outboundCampaignStateLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold),
            .ForeColor = AppTheme.BluePrimary,
            .Margin = New Padding(0, 2, ScalePx(6), 0)
        }

        ' Pause and resume both start hidden; UpdateOutboundCampaignControls shows at most one of
        ' them, chosen from the campaign status and the user's role.
        _outboundPauseButton = New Button() With {
            .Text = "⏸",
            .Width = ScalePx(28),
            .Height = ScalePx(22),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.OrangeWarning,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 9.0F),
            .Visible = False
        }
        _outboundPauseButton.FlatAppearance.BorderSize = 0
        AddHandler _outboundPauseButton.Click, AddressOf OutboundPauseButton_Click

        _outboundResumeButton = New Button() With {
            .Text = "▶",
            .Width = ScalePx(28),
            .Height = ScalePx(22),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.GreenSuccess,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 9.0F),
            .Visible = False
        }
        _outboundResumeButton.FlatAppearance.BorderSize = 0
        AddHandler _outboundResumeButton.Click, AddressOf OutboundResumeButton_Click

        ' Created here with the mode row's labels but placed in its own header row, row 2, not in
        ' the mode flow.
        _outboundWindowLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.Gray,
            .Margin = New Padding(ScalePx(10), 2, 0, 0)
        }

        ' The flow does not wrap, so mode text, status and whichever of pause or resume is visible
        ' stay on one line.
        modePanel.Controls.Add(_outboundModeLabel)
        modePanel.Controls.Add(_outboundCampaignStateLabel)
        modePanel.Controls.Add(_outboundPauseButton)
        modePanel.Controls.Add(_outboundResumeButton)

        _outboundSummaryLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 8.0F),
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Margin = New Padding(0, ScalePx(2), 0, 0)
        }

        _outboundOperatorStateLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Margin = New Padding(0, ScalePx(2), 0, 0)
        }

        ' A maximum width with height 0 makes this auto-sized label wrap at 450 scaled pixels and
        ' grow downward as far as the text needs.
        _outboundOperatorLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 7.0F),
            .ForeColor = Color.FromArgb(90, 90, 90),
            .Margin = New Padding(0, 0, 0, 0),
            .MaximumSize = New Size(ScalePx(450), 0)
        }

        _outboundOperatorTimeLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Visible = False
        }

        _outboundOrgLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Visible = False
        }
        _outboundOrgTimeLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Visible = False
        }

        ' Same wrapping rule as the operator label, at 480 scaled pixels.
        _outboundDispositionLabel = New Label() With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(100, 100, 100),
            .Margin = New Padding(0, ScalePx(2), 0, 0),
            .MaximumSize = New Size(ScalePx(480), 0)
        }

        layout.Controls.Add(campaignLabel, 0, 0)
        layout.Controls.Add(_outboundCampaignSelect, 1, 0)
        layout.Controls.Add(_outboundRefreshButton, 2, 0)
        layout.Controls.Add(modePanel, 0, 1)
        layout.SetColumnSpan(modePanel, 3)
        layout.Controls.Add(_outboundWindowLabel, 0, 2)
        layout.SetColumnSpan(_outboundWindowLabel, 3)
        layout.Controls.Add(_outboundSummaryLabel, 0, 3)
        layout.SetColumnSpan(_outboundSummaryLabel, 3)
        layout.Controls.Add(_outboundOperatorStateLabel, 0, 4)
        layout.SetColumnSpan(_outboundOperatorStateLabel, 3)
        layout.Controls.Add(_outboundOperatorLabel, 0, 5)
        layout.SetColumnSpan(_outboundOperatorLabel, 3)
        layout.Controls.Add(_outboundDispositionLabel, 0, 6)
        layout.SetColumnSpan(_outboundDispositionLabel, 3)
        panel.Controls.Add(layout)

        Return panel
    End Function

    ''' <summary>
    ''' Unlike the other sections, this card has a fixed 52-pixel scaled height and no auto-size,
    ''' and its three labels sit at absolute y positions 4, 20 and 38; changing a font or adding a
    ''' line means changing these positions and the height together.
    ''' </summary>
    Private Function BuildOutboundContactPanel() As Panel
        Dim contactPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Padding = New Padding(ScalePx(6), ScalePx(4), ScalePx(6), ScalePx(4)),
            .BackColor = AppTheme.BackgroundLight,
            .Height = ScalePx(52)
        }
        ' A region fits the size it was built for, so it is rebuilt on each resize to keep the
        ' corners rounded at the new width.
        AddHandler contactPanel.SizeChanged, Sub(sender, args)
            ApplyRoundedRegion(contactPanel, ScalePx(4))
        End Sub

        _outboundContactName = New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold),
            .ForeColor = AppTheme.TextDark,
            .Text = "Контакт не выбран",
            .Location = New Point(ScalePx(6), ScalePx(4))
        }

        _outboundContactPhone = New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = AppTheme.BluePrimary,
            .Text = "-",
            .Location = New Point(ScalePx(6), ScalePx(20))
        }

        _outboundContactMeta = New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 7.0F),
            .ForeColor = Color.Gray,
            .Text = "",
            .Location = New Point(ScalePx(6), ScalePx(38))
        }

        contactPanel.Controls.Add(_outboundContactName)
        contactPanel.Controls.Add(_outboundContactPhone)
        contactPanel.Controls.Add(_outboundContactMeta)
        ' Shapes the card at its starting size; the SizeChanged handler covers every later resize.
        ApplyRoundedRegion(contactPanel, ScalePx(4))
        Return contactPanel
    End Function

    ''' <summary>
    ''' Bordered box whose height follows its content, holding a caption over the history text; its
    ''' rounded region is rebuilt on each size change.
    ''' </summary>
    Private Function BuildOutboundHistoryPanel() As Panel
        Dim historyPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Padding = New Padding(ScalePx(6)),
            .BackColor = Color.White,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }
        historyPanel.BorderStyle = BorderStyle.FixedSingle

        Dim historyTitle As New Label() With {
            .AutoSize = True,
            .Text = "История попыток",
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold),
            .ForeColor = AppTheme.TextDark
        }

        _outboundHistoryLabel = New Label() With {
            .AutoSize = True,
            .Text = "Пока нет истории.",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, ScalePx(2), 0, 0)
        }

        ' A top-down, non-wrapping, auto-sized stack puts the history text under its caption and
        ' lets the panel grow as the text gets longer.
        Dim historyStack As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }
        historyStack.Controls.Add(historyTitle)
        historyStack.Controls.Add(_outboundHistoryLabel)
        historyPanel.Controls.Add(historyStack)
        AddHandler historyPanel.SizeChanged, Sub(sender, args)
            ApplyRoundedRegion(historyPanel, ScalePx(6))
        End Sub
        Return historyPanel
    End Function

    ''' <summary>
    ''' Fixed 36-pixel scaled strip; 4 pixels of top and bottom padding leave 28 for the auto-sized
    ''' buttons.
    ''' </summary>
    Private Function BuildOutboundActionsPanel() As Panel
        Dim actionsPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(36),
            .Padding = New Padding(0, ScalePx(4), 0, ScalePx(4))
        }

        _outboundNextButton = New Button() With {
            .Text = "Следующий контакт",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.BluePrimary,
            .ForeColor = Color.White
        }
        _outboundNextButton.FlatAppearance.BorderSize = 0
        AddHandler _outboundNextButton.Click, AddressOf OutboundNextContactButton_Click

        _outboundCallButton = New Button() With {
            .Text = "Звонить",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.GreenSuccess,
            .ForeColor = Color.White
        }
        _outboundCallButton.FlatAppearance.BorderSize = 0
        AddHandler _outboundCallButton.Click, AddressOf OutboundCall_Click

        Dim actionsPanelLayout As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False
        }
        actionsPanelLayout.Controls.Add(_outboundNextButton)
        actionsPanelLayout.Controls.Add(_outboundCallButton)

        actionsPanel.Controls.Add(actionsPanelLayout)
        Return actionsPanel
    End Function

    ''' <summary>
    ''' Wrap-up form in a two-column grid, 60 and 40 percent: result and retry side by side in rows
    ''' 0 and 1, then tags, comment, extra fields and the save row, each spanning both columns.
    ''' </summary>
    Private Function BuildOutboundWrapupPanel() As Panel
        Dim panel As New Panel() With {
            .Dock = DockStyle.Top,
            .Padding = New Padding(ScalePx(6)),
            .BackColor = Color.White,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }
        panel.BorderStyle = BorderStyle.FixedSingle

        Dim container As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = 9
        }
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        ' Nine auto-sized rows, 0 to 8, matching RowCount and the rows used below.
        For i = 0 To 8
            container.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        Dim dispositionLabel As New Label() With {
            .AutoSize = True,
            .Text = "Результат",
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Bold),
            .ForeColor = AppTheme.TextDark,
            .Margin = New Padding(0, 0, ScalePx(6), 0)
        }

        _outboundRetryLabel = New Label() With {
            .AutoSize = True,
            .Text = "Retry",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.DimGray
        }

        _outboundDispositionCombo = New ComboBox() With {
            .Dock = DockStyle.Top,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Margin = New Padding(0, 0, ScalePx(4), 0)
        }

        _outboundRetryCombo = New ComboBox() With {
            .Dock = DockStyle.Top,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        Dim tagsLabel As New Label() With {
            .AutoSize = True,
            .Text = "Теги",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, ScalePx(2), 0, 0)
        }

        ' A fixed 38-pixel scaled height shows only a few tags at a time; the rest are reached by
        ' scrolling inside the list.
        _outboundTagsList = New CheckedListBox() With {
            .Height = ScalePx(38),
            .Dock = DockStyle.Top
        }

        Dim commentLabel As New Label() With {
            .AutoSize = True,
            .Text = "Комментарий",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, ScalePx(2), 0, 0)
        }

        _outboundCommentBox = New TextBox() With {
            .Dock = DockStyle.Top,
            .Multiline = True,
            .Height = ScalePx(26)
        }

        _outboundFieldsLabel = New Label() With {
            .AutoSize = True,
            .Text = "Доп. поля",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, ScalePx(2), 0, 0)
        }

        ' Starts empty; as it auto-sizes, its height follows whatever rows are added to it.
        _outboundFieldsHost = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1
        }

        ' Same construction as EnsureOutboundSaveBar; whichever runs first creates the button and
        ' the other skips it, so the two copies must be changed together.
        If _outboundSaveButton Is Nothing Then
          _outboundSaveButton = New Button() With {
            .Text = "Сохранить",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.BluePrimary,
            .ForeColor = Color.White,
            .Enabled = True,
            .Cursor = Cursors.Hand
          }
          _outboundSaveButton.FlatAppearance.BorderSize = 0
          _outboundSaveButton.FlatAppearance.MouseOverBackColor = AppTheme.BlueDark
          _outboundSaveButton.FlatAppearance.MouseDownBackColor = AppTheme.BlueDark
          AddHandler _outboundSaveButton.Click, AddressOf OutboundSave_Click
        End If
        container.Controls.Add(dispositionLabel, 0, 0)
        container.Controls.Add(_outboundRetryLabel, 1, 0)
        container.Controls.Add(_outboundDispositionCombo, 0, 1)
        container.Controls.Add(_outboundRetryCombo, 1, 1)
        container.Controls.Add(tagsLabel, 0, 2)
        container.SetColumnSpan(tagsLabel, 2)
        container.Controls.Add(_outboundTagsList, 0, 3)
        container.SetColumnSpan(_outboundTagsList, 2)
        container.Controls.Add(commentLabel, 0, 4)
        container.SetColumnSpan(commentLabel, 2)
        container.Controls.Add(_outboundCommentBox, 0, 5)
        container.SetColumnSpan(_outboundCommentBox, 2)
        container.Controls.Add(_outboundFieldsLabel, 0, 6)
        container.SetColumnSpan(_outboundFieldsLabel, 2)
        container.Controls.Add(_outboundFieldsHost, 0, 7)
        container.SetColumnSpan(_outboundFieldsHost, 2)
        ' A right-to-left flow filling both columns puts the save button at the right edge of the
        ' form.
        Dim actionsFlow As New FlowLayoutPanel() With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, ScalePx(4), 0, 0)
        }
        actionsFlow.Controls.Add(_outboundSaveButton)
        container.Controls.Add(actionsFlow, 0, 8)
        container.SetColumnSpan(actionsFlow, 2)

        panel.Controls.Add(container)

        Return panel
    End Function

    ''' <summary>
    ''' Writes the campaign's mode and attempt limit into the header, or clears the label when no
    ''' campaign is given.
    ''' </summary>
    Private Sub UpdateOutboundModeLabel(campaign As OutboundCampaign)
        If _outboundModeLabel Is Nothing Then Return
        If campaign Is Nothing Then
            _outboundModeLabel.Text = ""
            Return
        End If
        ' Only "progressive", in any case, shows as Progressive; any other mode, including
        ' Nothing, shows as Preview. For example, Mode "PROGRESSIVE" with MaxAttempts 3 gives
        ' "Режим: Progressive • Макс. попыток: 3".
        Dim modeText = If(String.Equals(campaign.Mode, "progressive", StringComparison.OrdinalIgnoreCase), "Progressive", "Preview")
        _outboundModeLabel.Text = $"Режим: {modeText} • Макс. попыток: {campaign.MaxAttempts}"
    End Sub

    ''' <summary>
    ''' Refreshes the status text, the window text and the pause and resume buttons from
    ''' _outboundCurrentCampaign.
    ''' </summary>
    Private Sub UpdateOutboundCampaignControls()
        ' Both labels must exist, so calls made before the header is built do nothing.
        If _outboundCampaignStateLabel Is Nothing OrElse _outboundWindowLabel Is Nothing Then Return
        ' With no campaign, the text is cleared and both buttons are hidden; this path returns
        ' before UpdateOutboundButtons.
        If _outboundCurrentCampaign Is Nothing Then
            _outboundCampaignStateLabel.Text = ""
            _outboundWindowLabel.Text = ""
            If _outboundPauseButton IsNot Nothing Then _outboundPauseButton.Visible = False
            If _outboundResumeButton IsNot Nothing Then _outboundResumeButton.Visible = False
            Return
        End If

        ' The status is shown as stored, so its case and wording come straight from the campaign.
        _outboundCampaignStateLabel.Text = $"Статус: {_outboundCurrentCampaign.Status}"
        _outboundWindowLabel.Text = BuildOutboundWindowLabel(_outboundCurrentCampaign)

        Dim canManage = CanManageOutboundCampaign()
        If _outboundPauseButton IsNot Nothing Then
            ' Pause is offered only for an "active" campaign and resume only for a "paused" one,
            ' ignoring case, and both need a managing role; a status such as "completed" hides
            ' both, and one status cannot show both.
            _outboundPauseButton.Visible = canManage AndAlso String.Equals(_outboundCurrentCampaign.Status, "active", StringComparison.OrdinalIgnoreCase)
        End If
        If _outboundResumeButton IsNot Nothing Then
            _outboundResumeButton.Visible = canManage AndAlso String.Equals(_outboundCurrentCampaign.Status, "paused", StringComparison.OrdinalIgnoreCase)
        End If

        ' Runs only when a campaign is selected, after the state buttons are set.
        UpdateOutboundButtons()
    End Sub

    ''' <summary>
    ''' Grants campaign management to the manager, supervisor and admin roles only.
    ''' </summary>
    Private Function CanManageOutboundCampaign() As Boolean
        ' A missing chat service or role becomes an empty string, which the next line turns into
        ' False.
        Dim role = If(_chatService?.CurrentRole, "")
        If String.IsNullOrWhiteSpace(role) Then Return False
        ' Trimming and lowering make " Admin " match "admin"; any role not listed, such as
        ' "operator", gives False.
        Dim normalized = role.Trim().ToLowerInvariant()
        Return normalized = "manager" OrElse normalized = "supervisor" OrElse normalized = "admin"
    End Function

End Class
