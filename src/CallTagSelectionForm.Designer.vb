Partial Public Class CallTagSelectionForm
    Inherits Form

    Private pnlHeader As Panel
    Private lblTitle As Label
    Private lblHint As Label
    Private pnlTags As FlowLayoutPanel
    Private lblSelection As Label
    Private lblComment As Label
    Private txtComment As TextBox
    Private btnBack As Button
    Private btnSave As Button
    Private btnCancel As Button

    Private Sub InitializeComponents()
        ' === ОСНОВНЫЕ СВОЙСТВА ===
        Me.Text = "Тема звонка"
        Me.Size = New Size(420, 520)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        ' === ЗАГОЛОВОК С СИНИМ ФОНОМ ===
        pnlHeader = New Panel With {
            .Dock = DockStyle.Top,
            .Height = 56,
            .BackColor = AppTheme.BluePrimary
        }

        lblTitle = New Label With {
            .AutoSize = True,
            .Text = "Тема звонка",
            .Font = New Font("Segoe UI", 12.5F, FontStyle.Bold),
            .ForeColor = Color.White,
            .Location = New Point(16, 16)
        }
        pnlHeader.Controls.Add(lblTitle)

        ' === ОСНОВНОЙ КОНТЕНТ ===
        Dim mainPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 4,
            .ColumnCount = 1,
            .Padding = New Padding(16, 12, 16, 10)
        }
        mainPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        lblHint = New Label With {
            .AutoSize = True,
            .Text = "Пожалуйста, укажите тему последнего разговора.",
            .Font = New Font("Segoe UI", 9.5F),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, 0, 0, 8)
        }

        pnlTags = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0, 4, 0, 4)
        }
        AddHandler pnlTags.SizeChanged, Sub(s, e) AdjustTagButtonWidths()

        lblSelection = New Label With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Italic),
            .ForeColor = Color.Gray,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 8, 0, 0)
        }

        lblComment = New Label With {
            .AutoSize = True,
            .Text = "Комментарий (необязательно)",
            .Font = New Font("Segoe UI", 9.0F),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, 10, 0, 2)
        }

        txtComment = New TextBox With {
            .MaxLength = 200,
            .BorderStyle = BorderStyle.FixedSingle,
            .Dock = DockStyle.Top
        }

        Dim commentPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 1
        }
        commentPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        commentPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        commentPanel.Controls.Add(lblComment, 0, 0)
        commentPanel.Controls.Add(txtComment, 0, 1)

        mainPanel.Controls.Add(lblHint, 0, 0)
        mainPanel.Controls.Add(pnlTags, 0, 1)
        mainPanel.Controls.Add(lblSelection, 0, 2)
        mainPanel.Controls.Add(commentPanel, 0, 3)

        ' === ПАНЕЛЬ КНОПОК ===
        Dim pnlButtons As New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 56,
            .Padding = New Padding(16, 6, 16, 12)
        }

        Dim tableButtons As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1
        }
        tableButtons.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        tableButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tableButtons.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        btnBack = New Button With {
            .Text = "Назад",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Gainsboro
        }
        btnBack.FlatAppearance.BorderSize = 0
        btnBack.Visible = False

        btnSave = New Button With {
            .Text = "Сохранить",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.BluePrimary,
            .ForeColor = Color.White,
            .Enabled = False
        }
        btnSave.FlatAppearance.BorderSize = 0

        btnCancel = New Button With {
            .Text = "Отмена",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Gray,
            .ForeColor = Color.White
        }
        btnCancel.FlatAppearance.BorderSize = 0

        Dim pnlButtonsInner As New FlowLayoutPanel With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Dock = DockStyle.Fill
        }
        pnlButtonsInner.Controls.Add(btnSave)
        pnlButtonsInner.Controls.Add(btnCancel)

        tableButtons.Controls.Add(btnBack, 0, 0)
        tableButtons.Controls.Add(New Panel(), 1, 0)
        tableButtons.Controls.Add(pnlButtonsInner, 2, 0)

        pnlButtons.Controls.Add(tableButtons)

        ' === ДОБАВЛЯЕМ ВСЕ ЭЛЕМЕНТЫ НА ФОРМУ ===
        Me.Controls.Add(mainPanel)
        Me.Controls.Add(pnlButtons)
        Me.Controls.Add(pnlHeader)

        ' === ОБРАБОТЧИКИ СОБЫТИЙ ===
        AddHandler btnBack.Click, AddressOf btnBack_Click
        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        AddHandler Me.FormClosing, AddressOf CallTagSelectionForm_FormClosing
    End Sub

End Class
