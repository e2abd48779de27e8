' Builds and drives the left-hand calling surface of the form: the active and held call cards
' inside the calls view, the dialpad with its collapse toggle and call bar, and the number box
' with its placeholder. InitializeCallCards moves the designer's active-call labels into a
' coloured card, builds a hidden held-call card with a swap button, and stacks both above the
' queue status panel. The dialpad side is set up by InitializeDialpadToggle, which restyles
' btnCall and then calls InitializeCallBar to rehost it. ReorderMainPanels fixes the docking order
' of all left panels. The number box keeps a grey placeholder as real text, so reads go through
' GetDialNumberText and writes through SetDialNumber or ApplyNumberPlaceholder, and each change
' ends in UpdateCallButtonState.
Partial Public Class Form1
    Inherits Form

    Private Const TaggingMaxHangupAgeSeconds As Integer = 20
    Private _dialpadTogglePanel As Panel
    Private _dialpadChevron As Label
    ''' <summary>
    ''' Set on the first InitializeCallCards pass that finds pnlViewCalls, so the cards, labels and
    ''' handlers are built only once.
    ''' </summary>
    Private _callCardsInitialized As Boolean
    Private _callCardsLayout As TableLayoutPanel
    ''' <summary>
    ''' Auto-sizing host in the top row of _callCardsLayout; it grows and shrinks with the visible
    ''' cards so the row below gets the rest of the height.
    ''' </summary>
    Private _callCardsHost As Panel
    Private _activeCallCard As Panel
    Private _heldCallCard As Panel
    Private _heldCallNumber As Label
    Private _heldCallStatus As Label
    Private _heldCallDuration As Label
    Private _btnSwapCalls As Button
    Private _queueStatusPanel As Panel
    ''' <summary>
    ''' Shown as actual text in grey when the box is empty; any text equal to it counts as no
    ''' number.
    ''' </summary>
    Private Const NumberPlaceholder As String = "Введите номер"

    Private Sub InitializeCallCards()
        ' Nothing is built until pnlViewCalls exists; once the flag is set, later calls return at
        ' once.
        If _callCardsInitialized OrElse pnlViewCalls Is Nothing Then Return
        _callCardsInitialized = True
        If _callCardsLayout Is Nothing Then
            ' Two rows: row 0 autosizes to the call cards and row 1 takes all remaining height for
            ' the queue status panel.
            _callCardsLayout = New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = Color.Transparent,
                .Padding = New Padding(ScalePx(12), ScalePx(8), ScalePx(12), ScalePx(12))
            }
            _callCardsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            _callCardsLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            _callCardsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            _callCardsHost = New Panel With {
                .Dock = DockStyle.Fill,
                .BackColor = Color.Transparent,
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink
            }
            _callCardsLayout.Controls.Add(_callCardsHost, 0, 0)

            InitializeQueueStatusPanel()
            _callCardsLayout.Controls.Add(_queueStatusPanel, 0, 1)

            pnlViewCalls.Controls.Add(_callCardsLayout)
            ' The call buttons are added after the filling layout, so they dock first and keep the
            ' bottom of the view. RefreshActiveCallView shows them while a call is up.
            pnlCallControls.Visible = False
            pnlViewCalls.Controls.Add(pnlCallControls)
        End If

        _activeCallCard = New Panel With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(72),
            .BackColor = Color.FromArgb(55, 85, 85),
            .Padding = New Padding(ScalePx(14), ScalePx(4), ScalePx(14), ScalePx(4))
        }

        Dim innerLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.Transparent
        }

        innerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        innerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        innerLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' The designer labels are detached from their current parent so they can be re-laid out as
        ' the three rows of the active card.
        If lblActiveNumber.Parent IsNot Nothing Then lblActiveNumber.Parent.Controls.Remove(lblActiveNumber)
        If lblActiveStatus.Parent IsNot Nothing Then lblActiveStatus.Parent.Controls.Remove(lblActiveStatus)
        If lblActiveDuration.Parent IsNot Nothing Then lblActiveDuration.Parent.Controls.Remove(lblActiveDuration)

        lblActiveNumber.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        lblActiveStatus.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        lblActiveDuration.Font = New Font("Segoe UI", 8.5, FontStyle.Regular)

        lblActiveNumber.Dock = DockStyle.Fill
        lblActiveStatus.Dock = DockStyle.Fill
        lblActiveDuration.Dock = DockStyle.Fill

        lblActiveNumber.Margin = New Padding(0)
        lblActiveStatus.Margin = New Padding(0)
        lblActiveDuration.Margin = New Padding(0)

        lblActiveNumber.Cursor = Cursors.Hand
        ' Both number labels share CallNumberLabel_Click, so clicking either the active or the
        ' held number reaches the same handler.
        AddHandler lblActiveNumber.Click, AddressOf CallNumberLabel_Click

        innerLayout.Controls.Add(lblActiveNumber, 0, 0)
        innerLayout.Controls.Add(lblActiveStatus, 0, 1)
        innerLayout.Controls.Add(lblActiveDuration, 0, 2)

        _activeCallCard.Controls.Add(innerLayout)
        ' The card keeps its scaled 72 px height unless the three fonts need more; for example, if
        ' ScalePx returned its input and the labels measured 20, 16 and 15 px, the result is 4 + 4
        ' + 51 + 6 = 65, so 72 stays.
        _activeCallCard.Height = Math.Max(_activeCallCard.Height, CalculateCallCardHeight(lblActiveNumber.Font, lblActiveStatus.Font, lblActiveDuration.Font, _activeCallCard.Padding))

        ' Built hidden, so it takes no space in the docked stack until something makes it visible.
        _heldCallCard = New Panel With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(72),
            .BackColor = Color.FromArgb(50, 78, 78),
            .Padding = New Padding(ScalePx(14), ScalePx(4), ScalePx(14), ScalePx(4)),
            .Visible = False
        }

        _heldCallNumber = New Label With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 10.5, FontStyle.Bold),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "-",
            .Cursor = Cursors.Hand
        }
        AddHandler _heldCallNumber.Click, AddressOf CallNumberLabel_Click
        _heldCallNumber.Margin = New Padding(0)
        _heldCallNumber.Dock = DockStyle.Fill

        _heldCallStatus = New Label With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8.8, FontStyle.Regular),
            .ForeColor = Color.WhiteSmoke,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = ""
        }
        _heldCallStatus.Margin = New Padding(0)
        _heldCallStatus.Dock = DockStyle.Fill

        _heldCallDuration = New Label With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8.2, FontStyle.Regular),
            .ForeColor = Color.WhiteSmoke,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "00:00"
        }
        _heldCallDuration.Margin = New Padding(0)
        _heldCallDuration.Dock = DockStyle.Fill

        Dim heldLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.Transparent
        }
        heldLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        heldLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        heldLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        heldLayout.Controls.Add(_heldCallNumber, 0, 0)
        heldLayout.Controls.Add(_heldCallStatus, 0, 1)
        heldLayout.Controls.Add(_heldCallDuration, 0, 2)

        _btnSwapCalls = New Button With {
            .Text = "SWAP",
            .BackColor = AppTheme.BluePrimary,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(ScalePx(96), ScalePx(32)),
            .Margin = New Padding(ScalePx(12), 0, 0, 0),
            .Cursor = Cursors.Hand
        }
        _btnSwapCalls.FlatAppearance.BorderSize = 0
        AddHandler _btnSwapCalls.Click, AddressOf SwapCallsButton_Click

        ' The left column stretches for the held call text and the right column autosizes to the
        ' swap button.
        Dim heldRowLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.Transparent
        }
        heldRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        heldRowLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        heldRowLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        heldRowLayout.Controls.Add(heldLayout, 0, 0)
        heldRowLayout.Controls.Add(_btnSwapCalls, 1, 0)

        _heldCallCard.Controls.Add(heldRowLayout)
        _heldCallCard.Height = Math.Max(_heldCallCard.Height, CalculateCallCardHeight(_heldCallNumber.Font, _heldCallStatus.Font, _heldCallDuration.Font, _heldCallCard.Padding))

        ' Both cards dock Top and the control added last docks first, so the active card sits
        ' above the held card.
        _callCardsHost.Controls.Add(_heldCallCard)
        _callCardsHost.Controls.Add(_activeCallCard)

        ' Resets the row styles and forces a layout so the new cards are measured straight away.
        UpdateCallCardsLayout()
    End Sub

    Private Function CalculateCallCardHeight(numberFont As Font, statusFont As Font, durationFont As Font, padding As Padding) As Integer
        ' Measuring "Hg" covers both ascender and descender, giving each font's full line height
        ' regardless of the label's current text.
        Dim numberHeight = TextRenderer.MeasureText("Hg", numberFont).Height
        Dim statusHeight = TextRenderer.MeasureText("Hg", statusFont).Height
        Dim durationHeight = TextRenderer.MeasureText("Hg", durationFont).Height
        Dim contentHeight = numberHeight + statusHeight + durationHeight
        ' Fixed scaled slack for the space between the three rows.
        Dim spacing = ScalePx(6)
        Return padding.Top + padding.Bottom + contentHeight + spacing
    End Function

    Private Sub UpdateCallCardsLayout()
        ' Returns quietly if the cards layout has not been built yet or lacks its two rows.
        If _callCardsLayout Is Nothing OrElse _callCardsLayout.RowStyles.Count < 2 Then Return
        _callCardsLayout.RowStyles(0).SizeType = SizeType.AutoSize
        _callCardsLayout.RowStyles(0).Height = 0
        _callCardsLayout.RowStyles(1).SizeType = SizeType.Percent
        _callCardsLayout.RowStyles(1).Height = 100
        _callCardsLayout.PerformLayout()
    End Sub

    ''' <summary>
    ''' Creates a compact flat button of fixed scaled size, with no border and a small bold font;
    ''' the caller supplies the text and colours.
    ''' </summary>
    Private Function BuildBannerButton(text As String, back As Color, fore As Color) As Button
        Dim btn As New Button With {
            .Text = text,
            .BackColor = back,
            .ForeColor = fore,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(ScalePx(44), ScalePx(30)),
            .Margin = New Padding(ScalePx(4), 0, 0, 0),
            .Font = New Font("Segoe UI", 7.5, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function

    Private Sub CallSecondLineInput_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter from reaching the input as a character or beep
            ' before the second-line call is started.
            e.SuppressKeyPress = True
            CallSecondLineFromBanner()
        End If
    End Sub

    ''' <summary>
    ''' Removes each left-body panel that exists and adds them back in a fixed order, because docked
    ''' controls are laid out from the last one in the collection to the first; panels added later
    ''' therefore claim their edge first, and the dialpad, added first, is laid out last against
    ''' whatever space remains. Missing panels are skipped, so the order still holds among the ones
    ''' present.
    ''' </summary>
    Private Sub ReorderMainPanels()
        If pnlLeftBody Is Nothing Then Return
        Try
            ' Layout is suspended across the remove and add passes so the panel arranges itself
            ' once, and Finally resumes it even if a step throws.
            pnlLeftBody.SuspendLayout()
            Dim dial As Control = pnlDialpad
            Dim callBar As Control = _callBarPanel
            Dim number As Control = _numberPanel
            Dim banner As Control = _statusBannerPanel
            Dim toggle As Control = _dialpadTogglePanel
            Dim callBanner As Control = _callBannerPanel
            Dim second As Control = _secondLinePanel

            If dial IsNot Nothing Then pnlLeftBody.Controls.Remove(dial)
            If callBar IsNot Nothing Then pnlLeftBody.Controls.Remove(callBar)
            If number IsNot Nothing Then pnlLeftBody.Controls.Remove(number)
            If banner IsNot Nothing Then pnlLeftBody.Controls.Remove(banner)
            If toggle IsNot Nothing Then pnlLeftBody.Controls.Remove(toggle)
            If callBanner IsNot Nothing Then pnlLeftBody.Controls.Remove(callBanner)
            If second IsNot Nothing Then pnlLeftBody.Controls.Remove(second)

            If dial IsNot Nothing Then pnlLeftBody.Controls.Add(dial)
            If callBar IsNot Nothing Then pnlLeftBody.Controls.Add(callBar)
            If toggle IsNot Nothing Then pnlLeftBody.Controls.Add(toggle)
            If banner IsNot Nothing Then pnlLeftBody.Controls.Add(banner)
            If second IsNot Nothing Then pnlLeftBody.Controls.Add(second)
            If callBanner IsNot Nothing Then pnlLeftBody.Controls.Add(callBanner)
            If number IsNot Nothing Then pnlLeftBody.Controls.Add(number)

        Catch
        Finally
            pnlLeftBody.ResumeLayout()
        End Try
    End Sub

    Private Sub InitializeDialpadToggle()
        ' One-shot: returns if the body panel is missing or the toggle already exists.
        If pnlLeftBody Is Nothing OrElse _dialpadTogglePanel IsNot Nothing Then Return

        _dialpadTogglePanel = New Panel With {
            .Dock = DockStyle.Top,
            .Height = ScalePx(20),
            .BackColor = Color.FromArgb(235, 235, 235),
            .Padding = New Padding(0, ScalePx(2), 0, ScalePx(2))
        }

        Dim chevronContainer As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 1,
            .BackColor = Color.FromArgb(235, 235, 235)
        }
        ' SetDialpadCollapsed swaps this label's glyph between two icon-font characters to mirror
        ' the collapsed state.
        _dialpadChevron = New Label With {
            .AutoSize = True,
            .Text = ChrW(&HE70E),
            .Font = New Font("Segoe MDL2 Assets", 10.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(130, 130, 130),
            .Anchor = AnchorStyles.None,
            .Cursor = Cursors.Default
        }

        ' btnCall is restyled here as a square icon-font button with its image cleared;
        ' InitializeCallBar then moves it into the call bar.
        btnCall.BackColor = Color.FromArgb(225, 225, 225)
        btnCall.ForeColor = Color.FromArgb(80, 80, 80)
        btnCall.Font = New Font("Segoe MDL2 Assets", 14.0F, FontStyle.Regular)
        btnCall.Text = ChrW(&HE717)
        btnCall.Image = Nothing
        btnCall.Size = New Size(ScalePx(36), ScalePx(36))
        btnCall.Margin = New Padding(0)
        btnCall.Anchor = AnchorStyles.None

        chevronContainer.Controls.Add(_dialpadChevron, 0, 0)
        _dialpadTogglePanel.Controls.Add(chevronContainer)

        pnlLeftBody.Controls.Add(_dialpadTogglePanel)

        ' Click is wired on the panel, its layout and the label, because a click on a child
        ' control is not raised on its parent.
        AddHandler _dialpadTogglePanel.Click, AddressOf DialpadToggle_Click
        AddHandler chevronContainer.Click, AddressOf DialpadToggle_Click
        AddHandler _dialpadChevron.Click, AddressOf DialpadToggle_Click

        InitializeCallBar()
    End Sub

    Private Sub InitializeCallBar()
        ' One-shot: once the bar exists, calling this again does nothing.
        If pnlLeftBody Is Nothing OrElse _callBarPanel IsNot Nothing Then Return

        _callBarPanel = New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = ScalePx(38),
            .BackColor = Color.FromArgb(225, 225, 225),
            .Cursor = Cursors.Hand
        }

        If btnCall.Parent IsNot Nothing Then btnCall.Parent.Controls.Remove(btnCall)
        btnCall.Cursor = Cursors.Hand
        _callBarPanel.Controls.Add(btnCall)

        ' Later resizes recenter the button through CenterCallButton; the next statement places it
        ' once for the bar's current size.
        AddHandler _callBarPanel.SizeChanged, Sub() CenterCallButton()
        btnCall.Location = New Point((_callBarPanel.Width - btnCall.Width) \ 2,
                                     (_callBarPanel.Height - btnCall.Height) \ 2)

        pnlLeftBody.Controls.Add(_callBarPanel)
        ' A click anywhere on the bar is forwarded to btnCall, so the whole strip acts as the call
        ' button.
        AddHandler _callBarPanel.Click, Sub() btnCall.PerformClick()
    End Sub

    Private Sub StyleDialpadButtons()
        Try
            ' All twelve keys get the same flat look, with hover and press colours taken from
            ' AppTheme.
            Dim dialButtons As DialPadButton() = {btn0, btn1, btn2, btn3, btn4, btn5, btn6, btn7, btn8, btn9, btnStar, btnHash}
            For Each btn In dialButtons
                btn.BackColor = Color.White
                btn.DigitColor = AppTheme.TextDark
                btn.LettersColor = AppTheme.TextMuted
                btn.FlatAppearance.BorderSize = 0
                btn.FlatAppearance.MouseOverBackColor = AppTheme.HoverLight
                btn.FlatAppearance.MouseDownBackColor = AppTheme.HoverDark
            Next
            If pnlDialpad IsNot Nothing Then
                pnlDialpad.BackColor = AppTheme.BackgroundLight
                pnlDialpad.Padding = New Padding(ScalePx(6), ScalePx(4), ScalePx(6), ScalePx(4))
                ' Layout is recomputed on every dialpad resize and once now for the current size.
                AddHandler pnlDialpad.SizeChanged, Sub() LayoutDialpadButtons()
                LayoutDialpadButtons()
            End If
        Catch
        End Try
    End Sub

    Private Sub LayoutDialpadButtons()
        If pnlDialpad Is Nothing Then Return
        ' Buttons are placed row by row, three per row, so this order gives the keypad rows 1-2-3,
        ' 4-5-6, 7-8-9 and *-0-#.
        Dim dialButtons As DialPadButton() = {btn1, btn2, btn3, btn4, btn5, btn6, btn7, btn8, btn9, btnStar, btn0, btnHash}
        Dim columns As Integer = 3
        Dim rows As Integer = 4
        Dim horizontalSpacing As Integer = ScalePx(6)
        Dim verticalSpacing As Integer = ScalePx(6)
        Dim minSize As Integer = ScalePx(30)
        Dim maxSize As Integer = ScalePx(78)

        Dim margin As Padding = pnlDialpad.Padding
        Dim availableWidth As Integer = Math.Max(0, pnlDialpad.ClientSize.Width - margin.Left - margin.Right)
        Dim availableHeight As Integer = Math.Max(0, pnlDialpad.ClientSize.Height - margin.Top - margin.Bottom)
        ' With no room left after padding, for example while the panel is hidden or collapsed to
        ' zero, the buttons are left where they are.
        If availableWidth <= 0 OrElse availableHeight <= 0 Then Return

        ' The square size comes from the height first, clamped to 30..78 scaled px, then capped by
        ' width. Example with ScalePx leaving values unchanged and 240 x 300 px available: the
        ' height gives floor((300 - 18) / 4) = 70 and the width allows floor((240 - 24) / 3) = 72,
        ' so 70 stays.
        Dim buttonSize As Integer = CInt(Math.Floor((availableHeight - verticalSpacing * (rows - 1)) / rows))
        buttonSize = Math.Min(buttonSize, maxSize)
        buttonSize = Math.Max(buttonSize, minSize)

        ' The width cap reserves four gaps (both outer sides plus two between) across three
        ' columns, and is never lowered below the minimum size.
        Dim maxSizeByWidth As Integer = CInt(Math.Floor((availableWidth - horizontalSpacing * (columns + 1)) / columns))
        If maxSizeByWidth < minSize Then maxSizeByWidth = minSize
        If buttonSize > maxSizeByWidth Then buttonSize = maxSizeByWidth

        ' Leftover width is spread evenly into the four horizontal gaps; in the example floor((240
        ' - 210) / 4) = 7.
        Dim leftover As Integer = CInt(Math.Floor((availableWidth - buttonSize * columns) / (columns + 1)))
        ' When the gaps would fall below the spacing, the gap is pinned at the spacing and the
        ' button shrinks to fit, though never below the minimum size.
        If leftover < horizontalSpacing Then
            leftover = horizontalSpacing
            buttonSize = CInt(Math.Floor((availableWidth - leftover * (columns + 1)) / columns))
            buttonSize = Math.Max(buttonSize, minSize)
        End If

        Dim groupWidth As Integer = buttonSize * columns + leftover * (columns + 1)
        Dim groupHeight As Integer = buttonSize * rows + verticalSpacing * (rows - 1)

        ' The grid starts one gap in from the left and is centred vertically; in the example the
        ' group height is 280 + 18 = 298, so startY is margin.Top + (300 - 298) \ 2 = margin.Top +
        ' 1.
        Dim startX As Integer = margin.Left + Math.Max(0, leftover)
        Dim startY As Integer = margin.Top + Math.Max(0, (availableHeight - groupHeight) \ 2)

        For index = 0 To dialButtons.Length - 1
            Dim row As Integer = index \ columns
            Dim col As Integer = index Mod columns
            Dim x As Integer = startX + col * (buttonSize + leftover)
            Dim y As Integer = startY + row * (buttonSize + verticalSpacing)
            Dim btn As DialPadButton = dialButtons(index)
            btn.Size = New Size(buttonSize, buttonSize)
            btn.Location = New Point(x, y)
            ' Fonts scale with the button, with floors of 10 pt and 6 pt: a 70 px button gets 19.6
            ' pt digits and 8.4 pt letters.
            Dim digitFontSize As Single = Math.Max(10, buttonSize * 0.28F)
            Dim letterFontSize As Single = Math.Max(6, buttonSize * 0.12F)
            btn.DigitFont = New Font("Segoe UI", digitFontSize, FontStyle.Bold)
            btn.LettersFont = New Font("Segoe UI", letterFontSize, FontStyle.Regular)
        Next
    End Sub

    ''' <summary>
    ''' Hooks the focus, text and key handlers on txtNumber and brings its starting text and colour
    ''' in line with the placeholder rules.
    ''' </summary>
    Private Sub EnsureNumberPlaceholder()
        If txtNumber Is Nothing Then Return
        AddHandler txtNumber.GotFocus, AddressOf Number_GotFocus
        AddHandler txtNumber.LostFocus, AddressOf Number_LostFocus
        AddHandler txtNumber.TextChanged, AddressOf Number_TextChanged
        AddHandler txtNumber.KeyDown, AddressOf Number_KeyDown
        ' Blank text becomes the grey placeholder and real text gets the dark colour; text that
        ' already equals the placeholder keeps its current colour.
        If String.IsNullOrWhiteSpace(txtNumber.Text) Then
            ApplyNumberPlaceholder()
        ElseIf txtNumber.Text <> NumberPlaceholder Then
            txtNumber.ForeColor = Color.FromArgb(40, 40, 40)
        End If
        UpdateCallButtonState()
    End Sub

    Private Sub Number_GotFocus(sender As Object, e As EventArgs)
        ' Entering the box clears the placeholder so typing starts from empty; real text is left
        ' untouched.
        If txtNumber.Text = NumberPlaceholder Then
            txtNumber.Text = ""
            txtNumber.ForeColor = Color.FromArgb(40, 40, 40)
        End If
        UpdateCallButtonState()
    End Sub

    Private Sub Number_LostFocus(sender As Object, e As EventArgs)
        ' Whitespace-only text is replaced by the placeholder when the box loses focus.
        If String.IsNullOrWhiteSpace(txtNumber.Text) Then
            ApplyNumberPlaceholder()
        End If
        UpdateCallButtonState()
    End Sub

    Private Sub Number_TextChanged(sender As Object, e As EventArgs)
        UpdateCallButtonState()
    End Sub

    Private Sub Number_KeyDown(sender As Object, e As KeyEventArgs)
        ' Enter dials only while the call button is enabled, but the key is swallowed either way.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            e.Handled = True
            If btnCall IsNot Nothing AndAlso btnCall.Enabled Then
                btnCall.PerformClick()
            End If
        End If
    End Sub

    Private Sub ApplyNumberPlaceholder()
        If txtNumber Is Nothing Then Return
        ' Setting Text raises TextChanged, which also runs UpdateCallButtonState.
        txtNumber.Text = NumberPlaceholder
        txtNumber.ForeColor = Color.FromArgb(150, 150, 150)
        UpdateCallButtonState()
    End Sub

    ''' <summary>
    ''' Returns the trimmed number, or an empty string when the box is missing, blank or showing the
    ''' placeholder.
    ''' </summary>
    Private Function GetDialNumberText() As String
        If txtNumber Is Nothing Then Return ""
        Dim value = txtNumber.Text
        If String.IsNullOrWhiteSpace(value) Then Return ""
        If value = NumberPlaceholder Then Return ""
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Blank input shows the placeholder instead of storing whitespace; anything else is stored
    ''' untrimmed in the dark colour.
    ''' </summary>
    Private Sub SetDialNumber(value As String)
        If txtNumber Is Nothing Then Return
        If String.IsNullOrWhiteSpace(value) Then
            ApplyNumberPlaceholder()
            Return
        End If
        txtNumber.ForeColor = Color.FromArgb(40, 40, 40)
        txtNumber.Text = value
        UpdateCallButtonState()
    End Sub

    Private Sub DialpadToggle_Click(sender As Object, e As EventArgs)
        SetDialpadCollapsed(Not _dialpadCollapsed)
    End Sub

    ''' <summary>
    ''' Hides or shows the dialpad and the nav bar together, swaps the toggle glyph, then passes the
    ''' new state to UpdateCompactLayout.
    ''' </summary>
    Private Sub SetDialpadCollapsed(collapsed As Boolean)
        _dialpadCollapsed = collapsed
        If pnlDialpad IsNot Nothing Then
            pnlDialpad.Visible = Not collapsed
        End If
        If pnlNavBar IsNot Nothing Then
            pnlNavBar.Visible = Not collapsed
        End If
        If _dialpadChevron IsNot Nothing Then
            _dialpadChevron.Text = If(collapsed, ChrW(&HE70D), ChrW(&HE70E))
        End If
        UpdateCompactLayout(collapsed)
        ' The form height is restored only when expanding and only if a positive height was
        ' stored; the minimum size is put back only when a base size was recorded.
        If Not collapsed AndAlso _expandedLeftHeight > 0 Then
            Me.Height = _expandedLeftHeight
            If _baseMinimumSize <> Size.Empty Then
                Me.MinimumSize = _baseMinimumSize
            End If
        End If
    End Sub

End Class
