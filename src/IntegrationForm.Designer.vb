Partial Class IntegrationForm
    Inherits Form

    Private txtPath As TextBox
    Private btnBrowse As Button
    Private cmbTrigger As ComboBox
    Private btnSave As Button
    Private btnCancel As Button

    Private Sub InitializeComponent()
        Text = "Настройки интеграции"
        Size = New Size(450, 250)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.White

        Dim lblPath As New Label() With {
            .Text = "Путь к программе / URL:",
            .Location = New Point(20, 20),
            .AutoSize = True,
            .ForeColor = Color.Gray
        }

        txtPath = New TextBox() With {
            .Text = ExternalAppPath,
            .Location = New Point(20, 45),
            .Size = New Size(300, 25),
            .ReadOnly = False
        }

        btnBrowse = New Button() With {
            .Text = "Обзор...",
            .Location = New Point(330, 43),
            .Size = New Size(80, 28),
            .BackColor = Color.FromArgb(&H2F, &H4F, &H4F),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }

        Dim lblTrigger As New Label() With {
            .Text = "Событие:",
            .Location = New Point(20, 90),
            .AutoSize = True,
            .ForeColor = Color.Gray
        }

        cmbTrigger = New ComboBox() With {
            .Location = New Point(20, 115),
            .Size = New Size(200, 25),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        cmbTrigger.Items.AddRange(New Object() {"Отключено", "При ответе"})
        If Not ExternalAppEnabled Then cmbTrigger.SelectedIndex = 0 Else cmbTrigger.SelectedIndex = 1

        btnSave = New Button() With {
            .Text = "Сохранить",
            .Location = New Point(220, 160),
            .Size = New Size(100, 35),
            .BackColor = Color.FromArgb(&H2F, &H4F, &H4F),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }

        btnCancel = New Button() With {
            .Text = "Отмена",
            .Location = New Point(330, 160),
            .Size = New Size(90, 35),
            .FlatStyle = FlatStyle.Flat
        }

        AddHandler btnBrowse.Click, Sub()
                                        Using ofd As New OpenFileDialog
                                            ofd.Filter = "Executables (*.exe)|*.exe|All files (*.*)|*.*"
                                            If ofd.ShowDialog() = DialogResult.OK Then
                                                txtPath.Text = ofd.FileName
                                            End If
                                        End Using
                                    End Sub

        AddHandler btnSave.Click, Sub()
                                      ExternalAppPath = txtPath.Text
                                      ExternalAppArgs = ""
                                      If cmbTrigger.SelectedIndex <= 0 Then
                                          ExternalAppEnabled = False
                                          ExternalAppTrigger = 0
                                      Else
                                          ExternalAppEnabled = True
                                          ExternalAppTrigger = 1
                                      End If
                                      DialogResult = DialogResult.OK
                                      Close()
                                  End Sub

        AddHandler btnCancel.Click, Sub()
                                        Close()
                                    End Sub

        Controls.AddRange(New Control() {lblPath, txtPath, btnBrowse, lblTrigger, cmbTrigger, btnSave, btnCancel})
    End Sub

End Class
