Imports System.Windows.Forms

Partial Class NotificationForm
    Inherits Form

    Private chkSound As CheckBox
    Private chkCallEndedSound As CheckBox
    Private btnSave As Button
    Private btnCancel As Button

    Private Sub InitializeComponent()
        Me.Text = "Настройки уведомлений"
        Me.Size = New Drawing.Size(430, 230)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Drawing.Color.White

        chkSound = New CheckBox With {
            .Text = "Звук при новых сообщениях",
            .Location = New Drawing.Point(30, 40),
            .AutoSize = True,
           .Checked = Me.NotificationSoundEnabled,
            .Font = New Drawing.Font("Segoe UI", 10)
        }

        chkCallEndedSound = New CheckBox With {
            .Text = "Звук при завершении звонка клиентом",
            .Location = New Drawing.Point(30, 75),
            .AutoSize = True,
           .Checked = Me.CallEndedSoundEnabled,
            .Font = New Drawing.Font("Segoe UI", 10)
        }

        btnSave = New Button With {
            .Text = "Сохранить",
            .Location = New Drawing.Point(190, 140),
            .Size = New Drawing.Size(100, 35),
            .BackColor = Drawing.Color.FromArgb(47, 79, 79),
            .ForeColor = Drawing.Color.White,
            .FlatStyle = FlatStyle.Flat
        }

        btnCancel = New Button With {
            .Text = "Отмена",
            .Location = New Drawing.Point(300, 140),
            .Size = New Drawing.Size(90, 35),
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnSave.Click, Sub()
                                      Me.NotificationSoundEnabled = chkSound.Checked
                                      Me.CallEndedSoundEnabled = chkCallEndedSound.Checked
                                      Me.DialogResult = DialogResult.OK
                                      Me.Close()
                                  End Sub
        AddHandler btnCancel.Click, Sub() Me.Close()
        Me.Controls.AddRange({chkSound, chkCallEndedSound, btnSave, btnCancel})

    End Sub

End Class
