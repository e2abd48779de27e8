Partial Class ChatLoginForm
    Inherits System.Windows.Forms.Form

    Private txtServer As TextBox
    Private txtUsername As TextBox
    Private txtPassword As TextBox
    Private btnLogin As Button
    Private btnCancel As Button
    Private lblStatus As Label
    Private chkRemember As CheckBox
    Private pnlHeader As Panel
    Private lblTitle As Label

    Private Sub InitializeComponents()
        Me.Text = "Вход"
        Me.Size = New Size(350, 420)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        ' Header Panel
        pnlHeader = New Panel With {
            .Dock = DockStyle.Top,
            .Height = 50,
            .BackColor = _blueColor
        }

        lblTitle = New Label With {
            .Text = "Login",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(20, 12)
        }
        pnlHeader.Controls.Add(lblTitle)

        ' Server
        Dim lblServer As New Label With {
            .Text = "Сервер:",
            .Location = New Point(20, 70),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5)
        }
        txtServer = New TextBox With {
            .Location = New Point(20, 92),
            .Size = New Size(290, 28),
            .Font = New Font("Segoe UI", 10),
            .Text = "pbx.example"
        }

        ' Username
        Dim lblUsername As New Label With {
            .Text = "Логин:",
            .Location = New Point(20, 125),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5)
        }
        txtUsername = New TextBox With {
            .Location = New Point(20, 147),
            .Size = New Size(290, 28),
            .Font = New Font("Segoe UI", 10)
        }

        ' Password
        Dim lblPassword As New Label With {
            .Text = "Пароль:",
            .Location = New Point(20, 180),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5)
        }
        txtPassword = New TextBox With {
            .Location = New Point(20, 202),
            .Size = New Size(290, 28),
            .Font = New Font("Segoe UI", 10),
            .PasswordChar = "●"c
        }

        ' Remember checkbox
        chkRemember = New CheckBox With {
            .Text = "Сохранить пароль",
            .Location = New Point(20, 240),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9),
            .Enabled = True
        }

        ' Status label
        lblStatus = New Label With {
            .Location = New Point(20, 270),
            .Size = New Size(290, 20),
            .ForeColor = Color.Red,
            .Font = New Font("Segoe UI", 8.5)
        }

        ' Login button
        btnLogin = New Button With {
            .Text = "Войти",
            .Location = New Point(140, 310),
            .Size = New Size(80, 32),
            .BackColor = _blueColor,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9.5, FontStyle.Bold)
        }
        btnLogin.FlatAppearance.BorderSize = 0

        ' Cancel button
        btnCancel = New Button With {
            .Text = "Отмена",
            .Location = New Point(230, 310),
            .Size = New Size(80, 32),
            .BackColor = Color.Gray,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9.5)
        }
        btnCancel.FlatAppearance.BorderSize = 0

        ' Add controls
        Me.Controls.Add(pnlHeader)
        Me.Controls.Add(lblServer)
        Me.Controls.Add(txtServer)
        Me.Controls.Add(lblUsername)
        Me.Controls.Add(txtUsername)
        Me.Controls.Add(lblPassword)
        Me.Controls.Add(txtPassword)
        Me.Controls.Add(chkRemember)
        Me.Controls.Add(lblStatus)
        Me.Controls.Add(btnLogin)
        Me.Controls.Add(btnCancel)

        AddHandler btnLogin.Click, AddressOf btnLogin_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        AddHandler txtPassword.KeyDown, AddressOf txtPassword_KeyDown

        ' Set accept button
        Me.AcceptButton = btnLogin
        Me.CancelButton = btnCancel
    End Sub

End Class
