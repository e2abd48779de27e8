<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.btnTabAudio = New System.Windows.Forms.Button()
        Me.btnTabRingtone = New System.Windows.Forms.Button()
        Me.btnTabRecording = New System.Windows.Forms.Button()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.pnlAudio = New System.Windows.Forms.Panel()
        Me.lblMic = New System.Windows.Forms.Label()
        Me.cmbMicrophones = New System.Windows.Forms.ComboBox()
        Me.pbMicLevel = New System.Windows.Forms.ProgressBar()
        Me.lblSpk = New System.Windows.Forms.Label()
        Me.cmbSpeakers = New System.Windows.Forms.ComboBox()
        Me.pbSpkLevel = New System.Windows.Forms.ProgressBar()
        Me.lblVol = New System.Windows.Forms.Label()
        Me.trkVolume = New System.Windows.Forms.TrackBar()
        Me.btnTestAudio = New System.Windows.Forms.Button()
        Me.pnlRingtone = New System.Windows.Forms.Panel()
        Me.lblCurrentRingtone = New System.Windows.Forms.Label()
        Me.txtRingtonePath = New System.Windows.Forms.TextBox()
        Me.btnSelectRingtone = New System.Windows.Forms.Button()
        Me.btnPlayRingtone = New System.Windows.Forms.Button()
        Me.btnStopRingtone = New System.Windows.Forms.Button()
        Me.pnlRecording = New System.Windows.Forms.Panel()
        Me.lblRecordingRetention = New System.Windows.Forms.Label()
        Me.nudRecordingRetentionDays = New System.Windows.Forms.NumericUpDown()
        Me.lblHistoryRetention = New System.Windows.Forms.Label()
        Me.nudHistoryRetentionDays = New System.Windows.Forms.NumericUpDown()
        Me.lblRetentionHint = New System.Windows.Forms.Label()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.pnlTabs.SuspendLayout()
        Me.pnlContent.SuspendLayout()
        Me.pnlAudio.SuspendLayout()
        CType(Me.trkVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlRingtone.SuspendLayout()
        Me.pnlRecording.SuspendLayout()
        CType(Me.nudRecordingRetentionDays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudHistoryRetentionDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTabs
        '
        Me.pnlTabs.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.pnlTabs.Controls.Add(Me.btnTabAudio)
        Me.pnlTabs.Controls.Add(Me.btnTabRingtone)
        Me.pnlTabs.Controls.Add(Me.btnTabRecording)
        Me.pnlTabs.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTabs.Location = New System.Drawing.Point(0, 0)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Size = New System.Drawing.Size(160, 450)
        '
        'btnTabAudio
        '
        Me.btnTabAudio.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.btnTabAudio.FlatAppearance.BorderSize = 0
        Me.btnTabAudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTabAudio.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular)
        Me.btnTabAudio.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.btnTabAudio.Location = New System.Drawing.Point(0, 70)
        Me.btnTabAudio.Name = "btnTabAudio"
        Me.btnTabAudio.Size = New System.Drawing.Size(160, 50)
        Me.btnTabAudio.Text = "Audio"
        Me.btnTabAudio.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnTabAudio.Padding = New System.Windows.Forms.Padding(15, 0, 0, 0)
        '
        'btnTabRingtone
        '
        Me.btnTabRingtone.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.btnTabRingtone.FlatAppearance.BorderSize = 0
        Me.btnTabRingtone.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTabRingtone.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular)
        Me.btnTabRingtone.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.btnTabRingtone.Location = New System.Drawing.Point(0, 120)
        Me.btnTabRingtone.Name = "btnTabRingtone"
        Me.btnTabRingtone.Size = New System.Drawing.Size(160, 50)
        Me.btnTabRingtone.Text = "Ringtone"
        Me.btnTabRingtone.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnTabRingtone.Padding = New System.Windows.Forms.Padding(15, 0, 0, 0)
        '
        'btnTabRecording
        '
        Me.btnTabRecording.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.btnTabRecording.FlatAppearance.BorderSize = 0
        Me.btnTabRecording.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTabRecording.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular)
        Me.btnTabRecording.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.btnTabRecording.Location = New System.Drawing.Point(0, 170)
        Me.btnTabRecording.Name = "btnTabRecording"
        Me.btnTabRecording.Size = New System.Drawing.Size(160, 50)
        Me.btnTabRecording.Text = "Recording"
        Me.btnTabRecording.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnTabRecording.Padding = New System.Windows.Forms.Padding(15, 0, 0, 0)
        '
        'pnlContent
        '
        Me.pnlContent.BackColor = System.Drawing.Color.White
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(160, 0)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(440, 450)
        Me.pnlContent.Controls.Add(Me.pnlAudio)
        Me.pnlContent.Controls.Add(Me.pnlRingtone)
        Me.pnlContent.Controls.Add(Me.pnlRecording)
        '
        'pnlAudio
        '
        Me.pnlAudio.BackColor = System.Drawing.Color.White
        Me.pnlAudio.Location = New System.Drawing.Point(20, 20)
        Me.pnlAudio.Name = "pnlAudio"
        Me.pnlAudio.Size = New System.Drawing.Size(400, 360)
        Me.pnlAudio.Visible = False
        Me.pnlAudio.Controls.Add(Me.lblMic)
        Me.pnlAudio.Controls.Add(Me.cmbMicrophones)
        Me.pnlAudio.Controls.Add(Me.pbMicLevel)
        Me.pnlAudio.Controls.Add(Me.lblSpk)
        Me.pnlAudio.Controls.Add(Me.cmbSpeakers)
        Me.pnlAudio.Controls.Add(Me.pbSpkLevel)
        Me.pnlAudio.Controls.Add(Me.lblVol)
        Me.pnlAudio.Controls.Add(Me.trkVolume)
        Me.pnlAudio.Controls.Add(Me.btnTestAudio)
        '
        'lblMic
        '
        Me.lblMic.AutoSize = True
        Me.lblMic.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblMic.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lblMic.Location = New System.Drawing.Point(10, 15)
        Me.lblMic.Text = "Microphone:"
        '
        'cmbMicrophones
        '
        Me.cmbMicrophones.BackColor = System.Drawing.Color.White
        Me.cmbMicrophones.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbMicrophones.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cmbMicrophones.ForeColor = System.Drawing.Color.Black
        Me.cmbMicrophones.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMicrophones.Location = New System.Drawing.Point(10, 40)
        Me.cmbMicrophones.Size = New System.Drawing.Size(300, 30)
        '
        'pbMicLevel
        '
        Me.pbMicLevel.Location = New System.Drawing.Point(320, 40)
        Me.pbMicLevel.Name = "pbMicLevel"
        Me.pbMicLevel.Size = New System.Drawing.Size(70, 28)
        '
        'lblSpk
        '
        Me.lblSpk.AutoSize = True
        Me.lblSpk.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblSpk.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lblSpk.Location = New System.Drawing.Point(10, 85)
        Me.lblSpk.Text = "Speaker:"
        '
        'cmbSpeakers
        '
        Me.cmbSpeakers.BackColor = System.Drawing.Color.White
        Me.cmbSpeakers.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbSpeakers.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cmbSpeakers.ForeColor = System.Drawing.Color.Black
        Me.cmbSpeakers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSpeakers.Location = New System.Drawing.Point(10, 110)
        Me.cmbSpeakers.Size = New System.Drawing.Size(300, 30)
        '
        'pbSpkLevel
        '
        Me.pbSpkLevel.Location = New System.Drawing.Point(320, 110)
        Me.pbSpkLevel.Name = "pbSpkLevel"
        Me.pbSpkLevel.Size = New System.Drawing.Size(70, 28)
        '
        'lblVol
        '
        Me.lblVol.AutoSize = True
        Me.lblVol.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblVol.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lblVol.Location = New System.Drawing.Point(10, 160)
        Me.lblVol.Text = "Volume:"
        '
        'trkVolume
        '
        Me.trkVolume.Location = New System.Drawing.Point(10, 185)
        Me.trkVolume.Maximum = 100
        Me.trkVolume.Name = "trkVolume"
        Me.trkVolume.Size = New System.Drawing.Size(280, 50)
        Me.trkVolume.TickFrequency = 10
        Me.trkVolume.Value = 80
        '
        'btnTestAudio
        '
        Me.btnTestAudio.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.btnTestAudio.FlatAppearance.BorderSize = 0
        Me.btnTestAudio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTestAudio.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnTestAudio.ForeColor = System.Drawing.Color.White
        Me.btnTestAudio.Location = New System.Drawing.Point(300, 175)
        Me.btnTestAudio.Name = "btnTestAudio"
        Me.btnTestAudio.Size = New System.Drawing.Size(90, 40)
        Me.btnTestAudio.Text = "Test"
        '
        'pnlRingtone
        '
        Me.pnlRingtone.BackColor = System.Drawing.Color.White
        Me.pnlRingtone.Location = New System.Drawing.Point(20, 20)
        Me.pnlRingtone.Name = "pnlRingtone"
        Me.pnlRingtone.Size = New System.Drawing.Size(400, 360)
        Me.pnlRingtone.Visible = False
        Me.pnlRingtone.Controls.Add(Me.lblCurrentRingtone)
        Me.pnlRingtone.Controls.Add(Me.txtRingtonePath)
        Me.pnlRingtone.Controls.Add(Me.btnSelectRingtone)
        Me.pnlRingtone.Controls.Add(Me.btnPlayRingtone)
        Me.pnlRingtone.Controls.Add(Me.btnStopRingtone)
        '
        'lblCurrentRingtone
        '
        Me.lblCurrentRingtone.AutoSize = True
        Me.lblCurrentRingtone.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblCurrentRingtone.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lblCurrentRingtone.Location = New System.Drawing.Point(10, 15)
        Me.lblCurrentRingtone.Text = "Current Ringtone:"
        '
        'txtRingtonePath
        '
        Me.txtRingtonePath.BackColor = System.Drawing.Color.White
        Me.txtRingtonePath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRingtonePath.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.txtRingtonePath.ForeColor = System.Drawing.Color.Black
        Me.txtRingtonePath.Location = New System.Drawing.Point(10, 40)
        Me.txtRingtonePath.Size = New System.Drawing.Size(380, 30)
        Me.txtRingtonePath.ReadOnly = True
        Me.txtRingtonePath.Text = "Default"
        '
        'btnSelectRingtone
        '
        Me.btnSelectRingtone.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.btnSelectRingtone.FlatAppearance.BorderSize = 0
        Me.btnSelectRingtone.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSelectRingtone.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnSelectRingtone.ForeColor = System.Drawing.Color.White
        Me.btnSelectRingtone.Location = New System.Drawing.Point(10, 90)
        Me.btnSelectRingtone.Name = "btnSelectRingtone"
        Me.btnSelectRingtone.Size = New System.Drawing.Size(180, 45)
        Me.btnSelectRingtone.Text = "Select Ringtone..."
        '
        'btnPlayRingtone
        '
        Me.btnPlayRingtone.BackColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(113, Byte), Integer))
        Me.btnPlayRingtone.FlatAppearance.BorderSize = 0
        Me.btnPlayRingtone.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPlayRingtone.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnPlayRingtone.ForeColor = System.Drawing.Color.White
        Me.btnPlayRingtone.Location = New System.Drawing.Point(10, 150)
        Me.btnPlayRingtone.Name = "btnPlayRingtone"
        Me.btnPlayRingtone.Size = New System.Drawing.Size(100, 40)
        Me.btnPlayRingtone.Text = "> Play"
        '
        'btnStopRingtone
        '
        Me.btnStopRingtone.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(76, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnStopRingtone.FlatAppearance.BorderSize = 0
        Me.btnStopRingtone.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnStopRingtone.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.btnStopRingtone.ForeColor = System.Drawing.Color.White
        Me.btnStopRingtone.Location = New System.Drawing.Point(120, 150)
        Me.btnStopRingtone.Name = "btnStopRingtone"
        Me.btnStopRingtone.Size = New System.Drawing.Size(100, 40)
        Me.btnStopRingtone.Text = "Stop"
        '
        'pnlRecording
        '
        Me.pnlRecording.BackColor = System.Drawing.Color.White
        Me.pnlRecording.Location = New System.Drawing.Point(20, 20)
        Me.pnlRecording.Name = "pnlRecording"
        Me.pnlRecording.Size = New System.Drawing.Size(400, 360)
        Me.pnlRecording.Visible = False
        Me.pnlRecording.Controls.Add(Me.lblRecordingRetention)
        Me.pnlRecording.Controls.Add(Me.nudRecordingRetentionDays)
        Me.pnlRecording.Controls.Add(Me.lblHistoryRetention)
        Me.pnlRecording.Controls.Add(Me.nudHistoryRetentionDays)
        Me.pnlRecording.Controls.Add(Me.lblRetentionHint)
        '
        'lblRecordingRetention
        '
        Me.lblRecordingRetention.AutoSize = True
        Me.lblRecordingRetention.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblRecordingRetention.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lblRecordingRetention.Location = New System.Drawing.Point(10, 15)
        Me.lblRecordingRetention.Text = "Хранить записи разговоров (дней):"
        '
        'nudRecordingRetentionDays
        '
        Me.nudRecordingRetentionDays.BackColor = System.Drawing.Color.White
        Me.nudRecordingRetentionDays.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.nudRecordingRetentionDays.ForeColor = System.Drawing.Color.Black
        Me.nudRecordingRetentionDays.Location = New System.Drawing.Point(10, 40)
        Me.nudRecordingRetentionDays.Maximum = New Decimal(New Integer() {365, 0, 0, 0})
        Me.nudRecordingRetentionDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRecordingRetentionDays.Name = "nudRecordingRetentionDays"
        Me.nudRecordingRetentionDays.Size = New System.Drawing.Size(120, 30)
        Me.nudRecordingRetentionDays.Value = New Decimal(New Integer() {35, 0, 0, 0})
        '
        'lblHistoryRetention
        '
        Me.lblHistoryRetention.AutoSize = True
        Me.lblHistoryRetention.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblHistoryRetention.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lblHistoryRetention.Location = New System.Drawing.Point(10, 85)
        Me.lblHistoryRetention.Text = "Хранить историю звонков (дней):"
        '
        'nudHistoryRetentionDays
        '
        Me.nudHistoryRetentionDays.BackColor = System.Drawing.Color.White
        Me.nudHistoryRetentionDays.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.nudHistoryRetentionDays.ForeColor = System.Drawing.Color.Black
        Me.nudHistoryRetentionDays.Location = New System.Drawing.Point(10, 110)
        Me.nudHistoryRetentionDays.Maximum = New Decimal(New Integer() {365, 0, 0, 0})
        Me.nudHistoryRetentionDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudHistoryRetentionDays.Name = "nudHistoryRetentionDays"
        Me.nudHistoryRetentionDays.Size = New System.Drawing.Size(120, 30)
        Me.nudHistoryRetentionDays.Value = New Decimal(New Integer() {35, 0, 0, 0})
        '
        'lblRetentionHint
        '
        Me.lblRetentionHint.AutoSize = True
        Me.lblRetentionHint.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblRetentionHint.ForeColor = System.Drawing.Color.Gray
        Me.lblRetentionHint.Location = New System.Drawing.Point(10, 155)
        Me.lblRetentionHint.MaximumSize = New System.Drawing.Size(360, 0)
        Me.lblRetentionHint.Text = "Настройте хранение локальных файлов и истории отдельно."
        '
        'btnSave
        '
        Me.btnSave.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.btnSave.FlatAppearance.BorderSize = 0
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSave.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        Me.btnSave.ForeColor = System.Drawing.Color.White
        Me.btnSave.Location = New System.Drawing.Point(440, 400)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(120, 40)
        Me.btnSave.Text = "Save"
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btnCancel.FlatAppearance.BorderSize = 0
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.btnCancel.ForeColor = System.Drawing.Color.Black
        Me.btnCancel.Location = New System.Drawing.Point(310, 400)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(120, 40)
        Me.btnCancel.Text = "Cancel"
        '
        'SettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(600, 450)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlTabs)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SettingsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        Me.pnlTabs.ResumeLayout(False)
        Me.pnlContent.ResumeLayout(False)
        Me.pnlAudio.ResumeLayout(False)
        Me.pnlAudio.PerformLayout()
        CType(Me.trkVolume, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlRingtone.ResumeLayout(False)
        Me.pnlRingtone.PerformLayout()
        Me.pnlRecording.ResumeLayout(False)
        Me.pnlRecording.PerformLayout()
        CType(Me.nudRecordingRetentionDays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudHistoryRetentionDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTabs As Panel
    Friend WithEvents btnTabAudio As Button
    Friend WithEvents btnTabRingtone As Button
    Friend WithEvents btnTabRecording As Button
    Friend WithEvents pnlContent As Panel
    Friend WithEvents pnlAudio As Panel
    Friend WithEvents lblMic As Label
    Friend WithEvents cmbMicrophones As ComboBox
    Friend WithEvents pbMicLevel As ProgressBar
    Friend WithEvents lblSpk As Label
    Friend WithEvents cmbSpeakers As ComboBox
    Friend WithEvents pbSpkLevel As ProgressBar
    Friend WithEvents lblVol As Label
    Friend WithEvents trkVolume As TrackBar
    Friend WithEvents btnTestAudio As Button
    Friend WithEvents pnlRingtone As Panel
    Friend WithEvents lblCurrentRingtone As Label
    Friend WithEvents txtRingtonePath As TextBox
    Friend WithEvents btnSelectRingtone As Button
    Friend WithEvents btnPlayRingtone As Button
    Friend WithEvents btnStopRingtone As Button
    Friend WithEvents pnlRecording As Panel
    Friend WithEvents lblRecordingRetention As Label
    Friend WithEvents nudRecordingRetentionDays As NumericUpDown
    Friend WithEvents lblHistoryRetention As Label
    Friend WithEvents nudHistoryRetentionDays As NumericUpDown
    Friend WithEvents lblRetentionHint As Label
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
End Class
