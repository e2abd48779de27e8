Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCheckUpdates = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCloseView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChatLogin = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlRoot = New System.Windows.Forms.Panel()
        Me.pnlLeft = New System.Windows.Forms.Panel()
        Me.pnlRight = New System.Windows.Forms.Panel()
        Me.pnlLeftHeader = New System.Windows.Forms.Panel()
        Me.pnlLeftBody = New System.Windows.Forms.Panel()
        Me.pnlNavBar = New System.Windows.Forms.Panel()
        Me.tlpNav = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlOnlineDot = New System.Windows.Forms.Panel()
        Me.lblRegStatus = New System.Windows.Forms.Label()
        Me.btnQuickRegister = New System.Windows.Forms.Button()
        Me.txtNumber = New System.Windows.Forms.TextBox()
        Me.pnlNumberLine = New System.Windows.Forms.Panel()
        Me.btnCall = New OmniPhone.RoundedButton()
        Me.pnlDialpad = New System.Windows.Forms.Panel()
        Me.btn1 = New OmniPhone.DialPadButton()
        Me.btn2 = New OmniPhone.DialPadButton()
        Me.btn3 = New OmniPhone.DialPadButton()
        Me.btn4 = New OmniPhone.DialPadButton()
        Me.btn5 = New OmniPhone.DialPadButton()
        Me.btn6 = New OmniPhone.DialPadButton()
        Me.btn7 = New OmniPhone.DialPadButton()
        Me.btn8 = New OmniPhone.DialPadButton()
        Me.btn9 = New OmniPhone.DialPadButton()
        Me.btnStar = New OmniPhone.DialPadButton()
        Me.btn0 = New OmniPhone.DialPadButton()
        Me.btnHash = New OmniPhone.DialPadButton()
        Me.btnNavPhone = New System.Windows.Forms.Button()
        Me.btnNavContacts = New System.Windows.Forms.Button()
        Me.btnNavHistory = New System.Windows.Forms.Button()
        Me.btnNavMessages = New System.Windows.Forms.Button()
        Me.btnNavStats = New System.Windows.Forms.Button()
        Me.pnlNavMessages = New System.Windows.Forms.Panel()
        Me.lblNavMessagesBadge = New System.Windows.Forms.Label()
        Me.lblNavAnnouncementsBadge = New System.Windows.Forms.Label()
        Me.pnlRightHeader = New System.Windows.Forms.Panel()
        Me.lblRightTitle = New System.Windows.Forms.Label()
        Me.pnlRightContent = New System.Windows.Forms.Panel()
        Me.pnlViewCalls = New System.Windows.Forms.Panel()
        Me.lblActiveNumber = New System.Windows.Forms.Label()
        Me.lblActiveStatus = New System.Windows.Forms.Label()
        Me.lblActiveDuration = New System.Windows.Forms.Label()
        Me.pnlCallControls = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnHold = New System.Windows.Forms.Button()
        Me.btnConference = New System.Windows.Forms.Button()
        Me.btnTransfer = New System.Windows.Forms.Button()
        Me.btnMute = New System.Windows.Forms.Button()
        Me.btnHangup = New System.Windows.Forms.Button()
        Me.pnlViewContacts = New System.Windows.Forms.Panel()
        Me.txtContactsSearch = New System.Windows.Forms.TextBox()
        Me.lstContacts = New System.Windows.Forms.ListView()
        Me.pnlViewHistory = New System.Windows.Forms.Panel()
        Me.pnlHistoryTop = New System.Windows.Forms.Panel()
        Me.cmbHistoryFilter = New System.Windows.Forms.ComboBox()
        Me.grpHistory = New System.Windows.Forms.GroupBox()
        Me.dgvCallLog = New System.Windows.Forms.DataGridView()
        Me.colTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDirection = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDuration = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlViewMessages = New System.Windows.Forms.Panel()
        Me.lstMessages = New System.Windows.Forms.ListView()
        Me.pnlMessageInput = New System.Windows.Forms.Panel()
        Me.txtMsgNumber = New System.Windows.Forms.TextBox()
        Me.txtMsgText = New System.Windows.Forms.TextBox()
        Me.btnSendMsg = New System.Windows.Forms.Button()
        Me.pnlViewStats = New System.Windows.Forms.Panel()
        Me.lblStatsTitle = New System.Windows.Forms.Label()
        Me.lblStatsCalls = New System.Windows.Forms.Label()
        Me.lblStatsIncoming = New System.Windows.Forms.Label()
        Me.pbStatsIncoming = New System.Windows.Forms.ProgressBar()
        Me.lblStatsOutgoing = New System.Windows.Forms.Label()
        Me.pbStatsOutgoing = New System.Windows.Forms.ProgressBar()
        Me.lblStatsWork = New System.Windows.Forms.Label()
        Me.pbStatsWork = New System.Windows.Forms.ProgressBar()
        Me.pnlStatsIncomingTrack = New System.Windows.Forms.Panel()
        Me.pnlStatsIncomingFill = New System.Windows.Forms.Panel()
        Me.pnlStatsOutgoingTrack = New System.Windows.Forms.Panel()
        Me.pnlStatsOutgoingFill = New System.Windows.Forms.Panel()
        Me.pnlStatsWorkTrack = New System.Windows.Forms.Panel()
        Me.pnlStatsWorkFill = New System.Windows.Forms.Panel()
        Me.pnlPieHost = New System.Windows.Forms.Panel()
        Me.lblUserEmail = New System.Windows.Forms.Label()
        Me.lblShiftStartLabel = New System.Windows.Forms.Label()
        Me.lblShiftStartTime = New System.Windows.Forms.Label()
        Me.lblCallsTotal = New System.Windows.Forms.Label()
        Me.lblIncomingCount = New System.Windows.Forms.Label()
        Me.lblOutgoingCount = New System.Windows.Forms.Label()
        Me.lblWorkTotal = New System.Windows.Forms.Label()
        Me.lblUpdatedFooter = New System.Windows.Forms.Label()
        Me.pnlStatSep1 = New System.Windows.Forms.Panel()
        Me.pnlStatSep2 = New System.Windows.Forms.Panel()
        Me.pnlStatSep3 = New System.Windows.Forms.Panel()
        Me.pbLogo = New System.Windows.Forms.PictureBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvCallLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.mnuMain.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.mnuMain.ForeColor = System.Drawing.Color.White
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuHelp, Me.mnuCloseView})
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Padding = New System.Windows.Forms.Padding(8, 4, 0, 4)
        Me.mnuMain.Renderer = New ModernMenuRenderer()
        Me.mnuMain.Dock = System.Windows.Forms.DockStyle.Top
        Me.mnuMain.Size = New System.Drawing.Size(840, 30)
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettings, Me.mnuSeparator1, Me.mnuExit})
        Me.mnuFile.ForeColor = System.Drawing.Color.White
        Me.mnuFile.Text = "Menu"
        '
        'mnuSettings
        '
        Me.mnuSettings.ForeColor = System.Drawing.Color.White
        Me.mnuSettings.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuSettings.Text = "Настройки"
        '
        'mnuSeparator1
        '
        Me.mnuSeparator1.Size = New System.Drawing.Size(197, 6)
        '
        'mnuExit
        '
        Me.mnuExit.ForeColor = System.Drawing.Color.White
        Me.mnuExit.ShortcutKeys = CType((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.F4), System.Windows.Forms.Keys)
        Me.mnuExit.Text = "Exit"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCheckUpdates, Me.mnuHelpSeparator1, Me.mnuAbout})
        Me.mnuHelp.ForeColor = System.Drawing.Color.White
        Me.mnuHelp.Text = "Help"
        '
        'mnuCheckUpdates
        '
        Me.mnuCheckUpdates.ForeColor = System.Drawing.Color.White
        Me.mnuCheckUpdates.Text = "Проверить обновления"
        '
        'mnuHelpSeparator1
        '
        Me.mnuHelpSeparator1.Size = New System.Drawing.Size(220, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.ForeColor = System.Drawing.Color.White
        Me.mnuAbout.Text = "About"
        '
        'mnuCloseView
        '
        Me.mnuCloseView.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.mnuCloseView.ForeColor = System.Drawing.Color.White
        Me.mnuCloseView.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.mnuCloseView.Text = "✕"
        '
        'pnlRoot
        '
        Me.pnlRoot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRoot.Location = New System.Drawing.Point(0, 30)
        Me.pnlRoot.Name = "pnlRoot"
        Me.pnlRoot.Size = New System.Drawing.Size(840, 690)
        Me.pnlRoot.BackColor = System.Drawing.Color.White
        '
        'pnlLeft
        '
        Me.pnlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlLeft.Name = "pnlLeft"
        Me.pnlLeft.Size = New System.Drawing.Size(420, 690)
        Me.pnlLeft.BackColor = System.Drawing.Color.White
        '
        'pnlLeftHeader
        '
        Me.pnlLeftHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLeftHeader.Name = "pnlLeftHeader"
        Me.pnlLeftHeader.Size = New System.Drawing.Size(420, 140)
        Me.pnlLeftHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        '
        'pnlLeftBody
        '
        Me.pnlLeftBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLeftBody.Name = "pnlLeftBody"
        Me.pnlLeftBody.BackColor = System.Drawing.Color.White
        '
        'pnlNavBar
        '
        Me.pnlNavBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlNavBar.Name = "pnlNavBar"
        Me.pnlNavBar.Size = New System.Drawing.Size(420, 60)
        Me.pnlNavBar.BackColor = System.Drawing.Color.White
        '
        'tlpNav
        '
        Me.tlpNav.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpNav.ColumnCount = 5
        Me.tlpNav.RowCount = 1
        Me.tlpNav.BackColor = System.Drawing.Color.White
        Me.tlpNav.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlpNav.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlpNav.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlpNav.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlpNav.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlpNav.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Dim navBtns As Button() = {Me.btnNavPhone, Me.btnNavContacts, Me.btnNavHistory, Me.btnNavMessages, Me.btnNavStats}
        For Each navB As Button In navBtns
            navB.Dock = System.Windows.Forms.DockStyle.Fill
            navB.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            navB.FlatAppearance.BorderSize = 0
            navB.Font = New System.Drawing.Font("Segoe MDL2 Assets", 18.0!, System.Drawing.FontStyle.Regular)
            navB.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
            navB.BackColor = System.Drawing.Color.White
            navB.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Next
        Me.btnNavPhone.Text = ChrW(&HE717)  ' E717 — Phone Dial
        Me.btnNavContacts.Text = ChrW(&HE77B)  ' E77B — Contact
        Me.btnNavHistory.Text = ChrW(&HE823)  ' E823 — Calendar/History
        Me.btnNavMessages.Text = ChrW(&HE8BD)  ' E8BD — Chat Bubbles
        Me.btnNavStats.Text = ChrW(&HE9E9)  ' E9E9 — Dashboard/Stats
        Me.tlpNav.Controls.Add(Me.btnNavPhone, 0, 0)
        Me.tlpNav.Controls.Add(Me.btnNavContacts, 1, 0)
        Me.tlpNav.Controls.Add(Me.btnNavHistory, 2, 0)
        Me.tlpNav.Controls.Add(Me.pnlNavMessages, 3, 0)
        Me.tlpNav.Controls.Add(Me.btnNavStats, 4, 0)
        '
        'pnlNavMessages
        '
        Me.pnlNavMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNavMessages.BackColor = System.Drawing.Color.White
        Me.pnlNavMessages.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlNavMessages.Name = "pnlNavMessages"
        '
        'lblNavMessagesBadge
        '
        Me.lblNavMessagesBadge.AutoSize = False
        Me.lblNavMessagesBadge.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(76, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.lblNavMessagesBadge.ForeColor = System.Drawing.Color.White
        Me.lblNavMessagesBadge.Font = New System.Drawing.Font("Segoe UI", 7.5!, System.Drawing.FontStyle.Bold)
        Me.lblNavMessagesBadge.Size = New System.Drawing.Size(18, 18)
        Me.lblNavMessagesBadge.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblNavMessagesBadge.Visible = False
        Me.lblNavMessagesBadge.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.lblNavMessagesBadge.Location = New System.Drawing.Point(0, 0)
        Me.lblNavMessagesBadge.Name = "lblNavMessagesBadge"
        '
        'lblNavAnnouncementsBadge
        '
        Me.lblNavAnnouncementsBadge.AutoSize = False
        Me.lblNavAnnouncementsBadge.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(76, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.lblNavAnnouncementsBadge.ForeColor = System.Drawing.Color.White
        Me.lblNavAnnouncementsBadge.Font = New System.Drawing.Font("Segoe UI", 7.5!, System.Drawing.FontStyle.Bold)
        Me.lblNavAnnouncementsBadge.Size = New System.Drawing.Size(16, 16)
        Me.lblNavAnnouncementsBadge.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblNavAnnouncementsBadge.Visible = False
        Me.lblNavAnnouncementsBadge.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
        Me.lblNavAnnouncementsBadge.Location = New System.Drawing.Point(0, 0)
        Me.lblNavAnnouncementsBadge.Name = "lblNavAnnouncementsBadge"
        '
        'Nav container
        '
        Me.pnlNavMessages.Controls.Add(Me.btnNavMessages)
        Me.pnlNavMessages.Controls.Add(Me.lblNavMessagesBadge)
        Me.pnlNavMessages.Controls.Add(Me.lblNavAnnouncementsBadge)
        Me.pnlNavBar.Controls.Add(Me.tlpNav)
        '
        'pnlOnlineDot
        '
        Me.pnlOnlineDot.BackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(174, Byte), Integer), CType(CType(96, Byte), Integer))
        Me.pnlOnlineDot.Location = New System.Drawing.Point(18, 20)
        Me.pnlOnlineDot.Name = "pnlOnlineDot"
        Me.pnlOnlineDot.Size = New System.Drawing.Size(12, 12)

        '
        'lblRegStatus
        '
        Me.lblRegStatus.AutoSize = True
        Me.lblRegStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular)
        Me.lblRegStatus.ForeColor = System.Drawing.Color.White
        Me.lblRegStatus.Location = New System.Drawing.Point(18, 40)
        Me.lblRegStatus.Name = "lblRegStatus"
        Me.lblRegStatus.Text = "Онлайн"

        '
        'btnQuickRegister
        '
        Me.btnQuickRegister.BackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(174, Byte), Integer), CType(CType(96, Byte), Integer))
        Me.btnQuickRegister.FlatAppearance.BorderSize = 0
        Me.btnQuickRegister.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnQuickRegister.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.btnQuickRegister.ForeColor = System.Drawing.Color.White
        Me.btnQuickRegister.Location = New System.Drawing.Point(740, 3)
        Me.btnQuickRegister.Name = "btnQuickRegister"
        Me.btnQuickRegister.Size = New System.Drawing.Size(90, 24)
        Me.btnQuickRegister.Text = "Register"
        Me.btnQuickRegister.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right

        '
        'txtNumber - large, no border
        '
        Me.txtNumber.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtNumber.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Regular)
        Me.txtNumber.ForeColor = System.Drawing.Color.White
        Me.txtNumber.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.txtNumber.Location = New System.Drawing.Point(20, 80)
        Me.txtNumber.Name = "txtNumber"
        Me.txtNumber.Size = New System.Drawing.Size(290, 40)
        Me.txtNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        '
        'pnlNumberLine - thin line under number
        '
        Me.pnlNumberLine.BackColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlNumberLine.Location = New System.Drawing.Point(20, 122)
        Me.pnlNumberLine.Name = "pnlNumberLine"
        Me.pnlNumberLine.Size = New System.Drawing.Size(290, 1)

        '
        'btnCall - right of number
        '
        Me.btnCall.BackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(174, Byte), Integer), CType(CType(96, Byte), Integer))
        Me.btnCall.FlatAppearance.BorderSize = 0
        Me.btnCall.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCall.Font = New System.Drawing.Font("Segoe MDL2 Assets", 16.0!)
        Me.btnCall.ForeColor = System.Drawing.Color.White
        Me.btnCall.Location = New System.Drawing.Point(330, 75)
        Me.btnCall.Name = "btnCall"
        Me.btnCall.Size = New System.Drawing.Size(50, 50)
        Me.btnCall.Text = ChrW(&HE717)
        Me.btnCall.UseVisualStyleBackColor = False

        ' Left header controls
        '
        Me.pnlLeftHeader.Controls.Add(Me.pnlOnlineDot)
        Me.pnlLeftHeader.Controls.Add(Me.lblRegStatus)
        Me.pnlLeftHeader.Controls.Add(Me.txtNumber)
        Me.pnlLeftHeader.Controls.Add(Me.pnlNumberLine)
        Me.pnlLeftHeader.Controls.Add(Me.btnCall)
        '
        'pnlDialpad
        '
        Me.pnlDialpad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDialpad.BackColor = System.Drawing.Color.White
        Me.pnlDialpad.Padding = New System.Windows.Forms.Padding(25, 15, 25, 15)
        Me.pnlDialpad.Name = "pnlDialpad"
        '
        'DialPadButtons
        '
        Dim digitBtns As DialPadButton() = {Me.btn1, Me.btn2, Me.btn3, Me.btn4, Me.btn5, Me.btn6, Me.btn7, Me.btn8, Me.btn9, Me.btnStar, Me.btn0, Me.btnHash}
        For Each btn As DialPadButton In digitBtns
            btn.Size = New System.Drawing.Size(95, 80)
            btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            btn.BackColor = System.Drawing.Color.White
            btn.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
            btn.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Bold)
            btn.DigitFont = New System.Drawing.Font("Segoe UI", 20.0!, System.Drawing.FontStyle.Regular)
            btn.LettersFont = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Regular)
            btn.DigitColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
            btn.LettersColor = System.Drawing.Color.Gray
        Next
        Me.btn1.Text = "1" : Me.btn1.LettersText = "@"
        Me.btn2.Text = "2" : Me.btn2.LettersText = "ABC"
        Me.btn3.Text = "3" : Me.btn3.LettersText = "DEF"
        Me.btn4.Text = "4" : Me.btn4.LettersText = "GHI"
        Me.btn5.Text = "5" : Me.btn5.LettersText = "JKL"
        Me.btn6.Text = "6" : Me.btn6.LettersText = "MNO"
        Me.btn7.Text = "7" : Me.btn7.LettersText = "PQRS"
        Me.btn8.Text = "8" : Me.btn8.LettersText = "TUV"
        Me.btn9.Text = "9" : Me.btn9.LettersText = "WXYZ"
        Me.btnStar.Text = "*" : Me.btnStar.LettersText = ""
        Me.btn0.Text = "0" : Me.btn0.LettersText = "+"
        Me.btnHash.Text = "#" : Me.btnHash.LettersText = ""
        '
        'DialPad layout
        '
        Me.btn1.Location = New System.Drawing.Point(35, 10)
        Me.btn2.Location = New System.Drawing.Point(160, 10)
        Me.btn3.Location = New System.Drawing.Point(285, 10)

        Me.btn4.Location = New System.Drawing.Point(35, 105)
        Me.btn5.Location = New System.Drawing.Point(160, 105)
        Me.btn6.Location = New System.Drawing.Point(285, 105)

        Me.btn7.Location = New System.Drawing.Point(35, 200)
        Me.btn8.Location = New System.Drawing.Point(160, 200)
        Me.btn9.Location = New System.Drawing.Point(285, 200)

        Me.btnStar.Location = New System.Drawing.Point(35, 295)
        Me.btn0.Location = New System.Drawing.Point(160, 295)
        Me.btnHash.Location = New System.Drawing.Point(285, 295)

        Me.pnlDialpad.Controls.AddRange(New System.Windows.Forms.Control() {Me.btn1, Me.btn2, Me.btn3, Me.btn4, Me.btn5, Me.btn6, Me.btn7, Me.btn8, Me.btn9, Me.btnStar, Me.btn0, Me.btnHash})
        Me.pnlLeftBody.Controls.Add(Me.pnlDialpad)

        Me.pnlLeft.Controls.Add(Me.pnlLeftBody)
        Me.pnlLeft.Controls.Add(Me.pnlNavBar)
        Me.pnlLeft.Controls.Add(Me.pnlLeftHeader)

        Me.pnlRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRight.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.pnlRight.Name = "pnlRight"

        Me.pnlRightHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlRightHeader.Height = 30
        Me.pnlRightHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.pnlRightHeader.Name = "pnlRightHeader"

        Me.lblRightTitle.AutoSize = True
        Me.lblRightTitle.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblRightTitle.ForeColor = System.Drawing.Color.White
        Me.lblRightTitle.Location = New System.Drawing.Point(20, 10)
        Me.lblRightTitle.Name = "lblRightTitle"
        Me.lblRightTitle.Text = "Активные звонки"

        Me.pnlRightHeader.Controls.Add(Me.lblRightTitle)

        Me.pnlRightContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRightContent.Name = "pnlRightContent"
        Me.pnlRightContent.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        '
        'pnlViewCalls
        '
        Me.pnlViewCalls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlViewCalls.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.pnlViewCalls.Name = "pnlViewCalls"
        Me.pnlViewCalls.Visible = True
        '
        'lblActiveNumber
        '
        Me.lblActiveNumber.AutoSize = True
        Me.lblActiveNumber.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblActiveNumber.ForeColor = System.Drawing.Color.White
        Me.lblActiveNumber.Location = New System.Drawing.Point(25, 25)
        Me.lblActiveNumber.Text = "-"
        '
        'lblActiveStatus
        '
        Me.lblActiveStatus.AutoSize = True
        Me.lblActiveStatus.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblActiveStatus.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblActiveStatus.Location = New System.Drawing.Point(25, 60)
        Me.lblActiveStatus.Text = "Ready"
        '
        'lblActiveDuration
        '
        Me.lblActiveDuration.AutoSize = True
        Me.lblActiveDuration.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular)
        Me.lblActiveDuration.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblActiveDuration.Location = New System.Drawing.Point(25, 85)
        Me.lblActiveDuration.Text = "00:00"
        '
        'pnlCallControls (Pinned at Bottom)
        '
        Me.pnlCallControls.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlCallControls.Height = 90
        Me.pnlCallControls.FlowDirection = System.Windows.Forms.FlowDirection.LeftToRight
        Me.pnlCallControls.WrapContents = False
        Me.pnlCallControls.Padding = New System.Windows.Forms.Padding(25, 10, 25, 10)
        Me.pnlCallControls.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        '
        'Call Buttons
        '
        For Each btn As Button In New System.Windows.Forms.Button() {btnHold, btnConference, btnTransfer, btnMute, btnHangup}
            btn.Size = New System.Drawing.Size(85, 70)
            btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            btn.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Bold)
            btn.ForeColor = System.Drawing.Color.White
            btn.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Next
        Me.btnHold.Text = "HOLD"
        Me.btnConference.Text = "CONF"
        Me.btnTransfer.Text = "TRANSFER"
        Me.btnMute.Text = "MUTE"
        Me.btnHangup.Text = "END"
        Me.btnConference.Visible = False
        Me.pnlCallControls.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnHold, Me.btnConference, Me.btnTransfer, Me.btnMute, Me.btnHangup})
        '
        Me.pnlViewCalls.Controls.Add(Me.lblActiveNumber)
        Me.pnlViewCalls.Controls.Add(Me.lblActiveStatus)
        Me.pnlViewCalls.Controls.Add(Me.lblActiveDuration)
        '
        'pnlViewContacts
        '
        Me.pnlViewContacts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlViewContacts.BackColor = System.Drawing.Color.White
        Me.pnlViewContacts.Name = "pnlViewContacts"
        Me.pnlViewContacts.Visible = False
        '
        'txtContactsSearch
        '
        Me.txtContactsSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.txtContactsSearch.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.txtContactsSearch.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtContactsSearch.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtContactsSearch.Multiline = True
        Me.txtContactsSearch.Size = New System.Drawing.Size(480, 34)
        '
        'lstContacts
        '
        Me.lstContacts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstContacts.View = System.Windows.Forms.View.Details
        Me.lstContacts.FullRowSelect = True
        Me.lstContacts.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstContacts.Columns.Add("Name", 400)
        Me.lstContacts.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.pnlViewContacts.Controls.Add(Me.lstContacts)
        Me.pnlViewContacts.Controls.Add(Me.txtContactsSearch)
        '
        'pnlViewHistory
        '
        Me.pnlViewHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlViewHistory.BackColor = System.Drawing.Color.White
        Me.pnlViewHistory.Name = "pnlViewHistory"
        Me.pnlViewHistory.Visible = False
        '
        'pnlHistoryTop (filter row)
        '
        Me.pnlHistoryTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHistoryTop.Height = 45
        Me.pnlHistoryTop.BackColor = System.Drawing.Color.White
        '
        'cmbHistoryFilter
        '
        Me.cmbHistoryFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHistoryFilter.Items.AddRange(New Object() {"Все звонки", "Входящие", "Исходящие", "Пропущенные"})
        Me.cmbHistoryFilter.SelectedIndex = 0
        Me.cmbHistoryFilter.Location = New System.Drawing.Point(20, 10)
        Me.cmbHistoryFilter.Width = 160
        Me.pnlHistoryTop.Controls.Add(Me.cmbHistoryFilter)
        '
        'grpHistory
        '
        Me.grpHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpHistory.Text = ""
        Me.grpHistory.BackColor = System.Drawing.Color.White
        Me.grpHistory.ForeColor = System.Drawing.Color.White
        '
        'dgvCallLog
        '
        Me.dgvCallLog.AllowUserToAddRows = False
        Me.dgvCallLog.AllowUserToDeleteRows = False
        Me.dgvCallLog.AllowUserToResizeRows = False
        Me.dgvCallLog.BackgroundColor = System.Drawing.Color.White
        Me.dgvCallLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvCallLog.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCallLog.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colTime, Me.colDirection, Me.colNumber, Me.colStatus, Me.colDuration})
        Me.dgvCallLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvCallLog.MultiSelect = False
        Me.dgvCallLog.Name = "dgvCallLog"
        Me.dgvCallLog.ReadOnly = True
        Me.dgvCallLog.RowHeadersVisible = False
        Me.dgvCallLog.RowTemplate.Height = 34
        Me.dgvCallLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvCallLog.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'colTime
        '
        Me.colTime.DataPropertyName = "Time"
        Me.colTime.HeaderText = "Time"
        Me.colTime.Width = 90
        '
        'colDirection
        '
        Me.colDirection.DataPropertyName = "Direction"
        Me.colDirection.HeaderText = "Dir"
        Me.colDirection.Width = 70
        '
        'colNumber
        '
        Me.colNumber.DataPropertyName = "Number"
        Me.colNumber.HeaderText = "Number"
        Me.colNumber.Width = 120
        '
        'colStatus
        '
        Me.colStatus.DataPropertyName = "Status"
        Me.colStatus.HeaderText = "Status"
        Me.colStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        '
        'colDuration
        '
        Me.colDuration.DataPropertyName = "Duration"
        Me.colDuration.HeaderText = "Dur"
        Me.colDuration.Width = 70
        '
        'grpHistory
        '
        Me.grpHistory.Controls.Add(Me.dgvCallLog)
        Me.pnlViewHistory.Controls.Add(Me.grpHistory)
        Me.pnlViewHistory.Controls.Add(Me.pnlHistoryTop)
        '
        'pnlViewMessages
        '
        Me.pnlViewMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlViewMessages.BackColor = System.Drawing.Color.White
        Me.pnlViewMessages.Name = "pnlViewMessages"
        Me.pnlViewMessages.Visible = False
        '
        'lstMessages
        '
        Me.lstMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstMessages.View = System.Windows.Forms.View.Details
        Me.lstMessages.FullRowSelect = True
        Me.lstMessages.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstMessages.Columns.Add("Messages", 420)
        Me.lstMessages.BorderStyle = System.Windows.Forms.BorderStyle.None
        '
        'pnlMessageInput
        '
        Me.pnlMessageInput.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlMessageInput.Height = 150
        Me.pnlMessageInput.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(245, Byte), Integer))
        '
        'txtMsgNumber
        '
        Me.txtMsgNumber.Location = New System.Drawing.Point(20, 18)
        Me.txtMsgNumber.Width = 420
        Me.txtMsgNumber.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMsgNumber.BackColor = System.Drawing.Color.White
        Me.txtMsgNumber.Multiline = True
        Me.txtMsgNumber.Height = 32
        '
        'txtMsgText
        '
        Me.txtMsgText.Location = New System.Drawing.Point(20, 62)
        Me.txtMsgText.Width = 420
        Me.txtMsgText.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMsgText.BackColor = System.Drawing.Color.White
        Me.txtMsgText.Multiline = True
        Me.txtMsgText.Height = 42
        '
        'btnSendMsg
        '
        Me.btnSendMsg.Location = New System.Drawing.Point(360, 110)
        Me.btnSendMsg.Size = New System.Drawing.Size(80, 30)
        Me.btnSendMsg.Text = "Send"
        Me.btnSendMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.btnSendMsg.ForeColor = System.Drawing.Color.White
        Me.btnSendMsg.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSendMsg.FlatAppearance.BorderSize = 0
        '
        Me.pnlMessageInput.Controls.Add(Me.txtMsgNumber)
        Me.pnlMessageInput.Controls.Add(Me.txtMsgText)
        Me.pnlMessageInput.Controls.Add(Me.btnSendMsg)
        '
        Me.pnlViewMessages.Controls.Add(Me.lstMessages)
        Me.pnlViewMessages.Controls.Add(Me.pnlMessageInput)
        '
        'pnlViewStats
        '
        Me.pnlViewStats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlViewStats.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(79, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.pnlViewStats.Name = "pnlViewStats"
        Me.pnlViewStats.Visible = False
        '
        'lblUserEmail — top, small, faded
        '
        Me.lblUserEmail.AutoSize = True
        Me.lblUserEmail.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblUserEmail.ForeColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblUserEmail.Location = New System.Drawing.Point(20, 10)
        Me.lblUserEmail.Text = ""
        '
        'pnlStatSep1
        '
        Me.pnlStatSep1.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlStatSep1.Location = New System.Drawing.Point(20, 35)
        Me.pnlStatSep1.Size = New System.Drawing.Size(380, 1)
        '
        'lblShiftStartLabel
        '
        Me.lblShiftStartLabel.AutoSize = True
        Me.lblShiftStartLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblShiftStartLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblShiftStartLabel.Location = New System.Drawing.Point(20, 45)
        Me.lblShiftStartLabel.Text = "Фактическое начало смены"
        '
        'lblShiftStartTime — big, bold
        '
        Me.lblShiftStartTime.AutoSize = True
        Me.lblShiftStartTime.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lblShiftStartTime.ForeColor = System.Drawing.Color.White
        Me.lblShiftStartTime.Location = New System.Drawing.Point(20, 65)
        Me.lblShiftStartTime.Text = ""
        '
        'pnlStatSep2
        '
        Me.pnlStatSep2.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlStatSep2.Location = New System.Drawing.Point(20, 105)
        Me.pnlStatSep2.Size = New System.Drawing.Size(380, 1)
        '
        'lblStatsCalls — calls header
        '
        Me.lblStatsCalls.AutoSize = True
        Me.lblStatsCalls.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblStatsCalls.ForeColor = System.Drawing.Color.White
        Me.lblStatsCalls.Location = New System.Drawing.Point(20, 115)
        Me.lblStatsCalls.Text = "Звонки"
        '
        'lblCallsTotal
        '
        Me.lblCallsTotal.AutoSize = True
        Me.lblCallsTotal.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblCallsTotal.ForeColor = System.Drawing.Color.White
        Me.lblCallsTotal.Location = New System.Drawing.Point(280, 115)
        Me.lblCallsTotal.Text = ""
        '
        'lblStatsIncoming
        '
        Me.lblStatsIncoming.AutoSize = True
        Me.lblStatsIncoming.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblStatsIncoming.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblStatsIncoming.Location = New System.Drawing.Point(20, 140)
        Me.lblStatsIncoming.Text = "Входящие"
        '
        'lblIncomingCount — right side count
        '
        Me.lblIncomingCount.AutoSize = True
        Me.lblIncomingCount.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblIncomingCount.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblIncomingCount.Location = New System.Drawing.Point(300, 140)
        Me.lblIncomingCount.Text = ""
        '
        'pbStatsIncoming (hidden)
        '
        Me.pbStatsIncoming.Location = New System.Drawing.Point(20, 160)
        Me.pbStatsIncoming.Size = New System.Drawing.Size(380, 8)
        Me.pbStatsIncoming.Visible = False
        '
        'pnlStatsIncomingTrack — progress track
        '
        Me.pnlStatsIncomingTrack.BackColor = System.Drawing.Color.FromArgb(CType(CType(222, Byte), Integer), CType(CType(222, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.pnlStatsIncomingTrack.Location = New System.Drawing.Point(20, 160)
        Me.pnlStatsIncomingTrack.Size = New System.Drawing.Size(380, 6)
        '
        'pnlStatsIncomingFill — grey fill
        '
        Me.pnlStatsIncomingFill.BackColor = System.Drawing.Color.FromArgb(CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.pnlStatsIncomingFill.Location = New System.Drawing.Point(0, 0)
        Me.pnlStatsIncomingFill.Size = New System.Drawing.Size(0, 6)
        Me.pnlStatsIncomingTrack.Controls.Add(Me.pnlStatsIncomingFill)
        '
        'lblStatsOutgoing
        '
        Me.lblStatsOutgoing.AutoSize = True
        Me.lblStatsOutgoing.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblStatsOutgoing.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblStatsOutgoing.Location = New System.Drawing.Point(20, 175)
        Me.lblStatsOutgoing.Text = "Исходящие"
        '
        'lblOutgoingCount — right side count
        '
        Me.lblOutgoingCount.AutoSize = True
        Me.lblOutgoingCount.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblOutgoingCount.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblOutgoingCount.Location = New System.Drawing.Point(300, 175)
        Me.lblOutgoingCount.Text = "0 / 0"
        '
        'pbStatsOutgoing (hidden)
        '
        Me.pbStatsOutgoing.Location = New System.Drawing.Point(20, 195)
        Me.pbStatsOutgoing.Size = New System.Drawing.Size(380, 8)
        Me.pbStatsOutgoing.Visible = False
        '
        'pnlStatsOutgoingTrack
        '
        Me.pnlStatsOutgoingTrack.BackColor = System.Drawing.Color.FromArgb(CType(CType(222, Byte), Integer), CType(CType(222, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.pnlStatsOutgoingTrack.Location = New System.Drawing.Point(20, 195)
        Me.pnlStatsOutgoingTrack.Size = New System.Drawing.Size(380, 6)
        '
        'pnlStatsOutgoingFill
        '
        Me.pnlStatsOutgoingFill.BackColor = System.Drawing.Color.FromArgb(CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.pnlStatsOutgoingFill.Location = New System.Drawing.Point(0, 0)
        Me.pnlStatsOutgoingFill.Size = New System.Drawing.Size(0, 6)
        Me.pnlStatsOutgoingTrack.Controls.Add(Me.pnlStatsOutgoingFill)
        '
        'pnlStatSep3
        '
        Me.pnlStatSep3.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnlStatSep3.Location = New System.Drawing.Point(20, 215)
        Me.pnlStatSep3.Size = New System.Drawing.Size(380, 1)
        '
        'lblStatsWork — "Рабочее время"
        '
        Me.lblStatsWork.AutoSize = True
        Me.lblStatsWork.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblStatsWork.ForeColor = System.Drawing.Color.White
        Me.lblStatsWork.Location = New System.Drawing.Point(20, 225)
        Me.lblStatsWork.Text = "Рабочее время"
        '
        'lblWorkTotal
        '
        Me.lblWorkTotal.AutoSize = True
        Me.lblWorkTotal.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblWorkTotal.ForeColor = System.Drawing.Color.White
        Me.lblWorkTotal.Location = New System.Drawing.Point(250, 227)
        Me.lblWorkTotal.Text = "0 ч 00 м"
        '
        'pbStatsWork (hidden)
        '
        Me.pbStatsWork.Location = New System.Drawing.Point(20, 250)
        Me.pbStatsWork.Size = New System.Drawing.Size(380, 8)
        Me.pbStatsWork.Visible = False
        '
        'pnlStatsWorkTrack
        '
        Me.pnlStatsWorkTrack.BackColor = System.Drawing.Color.FromArgb(CType(CType(222, Byte), Integer), CType(CType(222, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.pnlStatsWorkTrack.Location = New System.Drawing.Point(20, 250)
        Me.pnlStatsWorkTrack.Size = New System.Drawing.Size(380, 6)
        '
        'pnlStatsWorkFill
        '
        Me.pnlStatsWorkFill.BackColor = System.Drawing.Color.FromArgb(CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.pnlStatsWorkFill.Location = New System.Drawing.Point(0, 0)
        Me.pnlStatsWorkFill.Size = New System.Drawing.Size(0, 6)
        Me.pnlStatsWorkTrack.Controls.Add(Me.pnlStatsWorkFill)
        '
        'pnlPieHost
        '
        Me.pnlPieHost.Location = New System.Drawing.Point(20, 275)
        Me.pnlPieHost.Size = New System.Drawing.Size(380, 200)
        Me.pnlPieHost.BackColor = System.Drawing.Color.Transparent
        '
        'lblUpdatedFooter
        '
        Me.lblUpdatedFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblUpdatedFooter.Height = 30
        Me.lblUpdatedFooter.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblUpdatedFooter.ForeColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblUpdatedFooter.Text = "Обновлено: 14:00"
        '
        Me.pnlViewStats.Controls.Add(Me.lblUserEmail)
        Me.pnlViewStats.Controls.Add(Me.pnlStatSep1)
        Me.pnlViewStats.Controls.Add(Me.lblShiftStartLabel)
        Me.pnlViewStats.Controls.Add(Me.lblShiftStartTime)
        Me.pnlViewStats.Controls.Add(Me.pnlStatSep2)
        Me.pnlViewStats.Controls.Add(Me.lblStatsCalls)
        Me.pnlViewStats.Controls.Add(Me.lblCallsTotal)
        Me.pnlViewStats.Controls.Add(Me.lblStatsIncoming)
        Me.pnlViewStats.Controls.Add(Me.lblIncomingCount)
        Me.pnlViewStats.Controls.Add(Me.pbStatsIncoming)
        Me.pnlViewStats.Controls.Add(Me.pnlStatsIncomingTrack)
        Me.pnlViewStats.Controls.Add(Me.lblStatsOutgoing)
        Me.pnlViewStats.Controls.Add(Me.lblOutgoingCount)
        Me.pnlViewStats.Controls.Add(Me.pbStatsOutgoing)
        Me.pnlViewStats.Controls.Add(Me.pnlStatsOutgoingTrack)
        Me.pnlViewStats.Controls.Add(Me.pnlStatSep3)
        Me.pnlViewStats.Controls.Add(Me.lblStatsWork)
        Me.pnlViewStats.Controls.Add(Me.lblWorkTotal)
        Me.pnlViewStats.Controls.Add(Me.pbStatsWork)
        Me.pnlViewStats.Controls.Add(Me.pnlStatsWorkTrack)
        Me.pnlViewStats.Controls.Add(Me.pnlPieHost)
        Me.pnlViewStats.Controls.Add(Me.lblUpdatedFooter)
        '
        'Mount View Controls into Right Panel
        '
        Me.pnlRightContent.Controls.Add(Me.pnlViewCalls)
        Me.pnlRightContent.Controls.Add(Me.pnlViewContacts)
        Me.pnlRightContent.Controls.Add(Me.pnlViewHistory)
        Me.pnlRightContent.Controls.Add(Me.pnlViewMessages)
        Me.pnlRightContent.Controls.Add(Me.pnlViewStats)
        '
        Me.pnlRight.Controls.Add(Me.pnlRightContent)
        Me.pnlRight.Controls.Add(Me.pnlRightHeader)
        '
        'Add to Root
        '
        Me.pnlRoot.Controls.Add(Me.pnlRight)
        Me.pnlRoot.Controls.Add(Me.pnlLeft)
        '
        'pbLogo — hidden
        '
        Me.pbLogo.BackColor = System.Drawing.Color.Transparent
        Me.pbLogo.Visible = False
        Me.pbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom

        '
        'lblStatus — hidden
        '
        Me.lblStatus.Visible = False

        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(840, 720)
        Me.Controls.Add(Me.pnlRoot)
        Me.Controls.Add(Me.mnuMain)
        Me.Controls.Add(Me.btnQuickRegister)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.mnuMain
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OmniPhone"
        CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvCallLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
