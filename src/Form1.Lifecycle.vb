' Builds the main phone window: the constructor creates the audio, optional recording, SIP and
' call-history services, loads saved settings, then builds the UI, timers and chat. Load and Shown
' apply the saved window size, the update menu state and chat auto-login. SizeChanged records the
' expanded width and height that ApplyWindowMode later restores, unless a flag marks the resize as
' programmatic. Closing runs in two passes while registered: the first pass unregisters and
' schedules a second Close, and FormClosed then disposes the services. Navigation buttons go
' through ToggleView and SelectView, which show one right-hand view at a time and keep the nav
' highlight in step.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.Logging
Imports Microsoft.Win32
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports SIPSorcery.Net
Imports OmniPhone.Networking
Imports OmniPhone.Chat
Imports OmniPhone.Services
Imports WinTimer = System.Windows.Forms.Timer ' Disambiguate timer type for WinForms

Partial Public Class Form1
    Inherits Form

#Region "--- Update Check State ---"
    ''' <summary>
    ''' The About box appends a new-version line only while this is True, quoting
    ''' _updateLatestVersion.
    ''' </summary>
    Private _updateAvailable As Boolean = False
    Private _updateLatestVersion As String = ""
    Private _updateDownloadUrl As String = ""
    Private _updateReleaseNotes As String = ""
    Private _updateNoticeShown As Boolean = False
    Private _updateCheckInProgress As Integer = 0
    Private _updateInstallInProgress As Integer = 0
#End Region

#Region "--- State Fields ---"

    Private _isCallActive As Boolean = False
    Private _isDialing As Boolean = False
    Private _isRegistered As Boolean = False
    ''' <summary>
    ''' Lets FormClosing tell its first pass from the delayed second one: once True, a Close no
    ''' longer cancels and goes straight to shutdown.
    ''' </summary>
    Private _isExiting As Boolean = False

    ' --- App Settings ---
    Private _ringtonePath As String = ""
    Private _externalAppEnabled As Boolean = False
    Private _externalAppPath As String = ""
    Private _externalAppArgs As String = ""
    Private _notificationSoundEnabled As Boolean = True  ' Play sound when showing notification
    Private _callEndedSoundEnabled As Boolean = True  ' Play sound when incoming call ends (timeout/rejected/cancelled)
    ' Recording retention: loaded from AppSettings (default set there)
    Private _recordingRetentionDays As Integer = AppSettings.DefaultRecordingRetentionDays
    Private _callHistoryRetentionDays As Integer = AppSettings.DefaultCallHistoryRetentionDays
    Private _externalAppTrigger As Integer = 0

    ' --- Cached Credentials ---
    Private _sessionServer As String = ""
    Private _sessionUsername As String = ""
    Private _sessionPassword As String = ""

    Private _chatLoginInProgress As Integer = 0

    ' --- Window Mode State ---
    Private _freeWindowModeEnabled As Boolean = False
    Private _alwaysOnTopEnabled As Boolean = False
    ''' <summary>
    ''' True while ApplyWindowMode sets the menu check mark itself, so OnFreeWindowModeChanged
    ''' ignores the CheckedChanged it raises instead of re-entering ApplyWindowMode.
    ''' </summary>
    Private _syncingWindowModeMenu As Boolean = False
    Private _savedWindowSize As Size = Size.Empty

    ''' <summary>
    ''' Both stay -1 until LoadRegistrySettings fills them; the constructor builds AudioService with
    ''' these defaults and then calls ChangeDevices again with the loaded values.
    ''' </summary>
    Private _micIndex As Integer = -1
    Private _spkIndex As Integer = -1

    ' --- Session State ---
    Private _sipServer As String = ""
    Private _sipUser As String = ""
    Private _sipPassword As String = ""
    Private _sipPort As String = AppSettings.DefaultSipPort
    Private _sipTransportType As Integer = 0

    ' --- Nav Sizing ---
    Private _currentView As MainView = MainView.Calls
    Private _navIconSizePx As Integer = 0
    ''' <summary>
    ''' Width last seen with the right panel shown, or, in free mode, a collapsed-panel width larger
    ''' than the collapsed minimum. ApplyWindowMode widens the window back to at least this, and
    ''' zero means none recorded yet.
    ''' </summary>
    Private _expandedWidth As Integer = 0
    Private _leftPanelDefaultWidth As Integer = 0
    ''' <summary>
    ''' Set while code assigns Width itself, so Form1_SizeChanged does not store the programmatic
    ''' size as the user's expanded size.
    ''' </summary>
    Private _suppressSizeTracking As Boolean = False
    ''' <summary>
    ''' While True, SizeChanged still records sizes but skips the free-mode minimum-size update and
    ''' the restore sync.
    ''' </summary>
    Private _updatingWindowConstraints As Boolean = False

    ''' <summary>
    ''' Previous WindowState, kept so SizeChanged can spot a restore from Minimized to Normal.
    ''' </summary>
    Private _lastWindowState As FormWindowState = FormWindowState.Normal
    Private _pendingRestoreLayoutSync As Boolean = False
#End Region

    ''' <summary>
    ''' The order matters: the services exist before settings load, the loaded device indices are
    ''' applied afterwards, and the UI and window mode are built only once the settings fields hold
    ''' their saved values.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _audioService = New AudioService(_micIndex, _spkIndex)
        ' The recording service exists only when local recording is enabled, so SipService may
        ' receive Nothing here.
        _recordingService = If(AppSettings.LocalRecordingEnabled, New CallRecordingService(), Nothing)
        _sipService = New SipService(_audioService, _recordingService)
        _historyService = New CallHistoryService(0)
        AddHandler _audioService.MuteChanged, AddressOf OnAudioMuteChanged
        AddHandler _audioService.ErrorOccurred, AddressOf OnAudioError
        LoadLogo()
        LoadRegistrySettings()
        _audioService.ChangeDevices(_micIndex, _spkIndex)
        Try
            ' With auto-generation off, only the columns already defined on the grid appear; a
            ' binding failure is swallowed so construction continues.
            dgvCallLog.AutoGenerateColumns = False
            dgvCallLog.DataSource = _historyService.History
        Catch ex As Exception
        End Try
        InitializeUi()
        ' Applies the saved mode without persist, since the value was just read from settings.
        ApplyWindowMode(_freeWindowModeEnabled, False)
        ' Both timers are only created and given their AppSettings intervals here; nothing in this
        ' constructor starts them.
        tmrKeepAlive = New WinTimer()
        tmrKeepAlive.Interval = AppSettings.KeepAliveIntervalMs
        tmrCallDuration = New WinTimer()
        tmrCallDuration.Interval = AppSettings.CallDurationUpdateMs
        Try
            ' Routes the SIPSorcery library's logging to the console at Debug level; if the logger
            ' cannot be set up, construction continues without it.
            SIPSorcery.LogFactory.Set(LoggerFactory.Create(Sub(builder As ILoggingBuilder)
                                                               builder.AddConsole()
                                                               builder.SetMinimumLevel(LogLevel.Debug)
                                                           End Sub))
        Catch ex As Exception
        End Try
        InitializeChat()
    End Sub

    ''' <summary>
    ''' Uses an icon file beside the executable when one exists; a missing or unreadable file leaves
    ''' the current icon, and errors are ignored.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim iconPath As String = Path.Combine(Application.StartupPath, "omniphone.ico")
            If File.Exists(iconPath) Then
                Me.Icon = New Icon(iconPath)
            End If
        Catch ex As Exception
        End Try
        ApplySavedWindowSize()
        ApplyUpdateMenuState()
        PositionQuickRegister()
        ' TopMost comes from the loaded always-on-top setting.
        Me.TopMost = _alwaysOnTopEnabled
    End Sub

    ''' <summary>
    ''' Runs after the first display: hides the right panel, applies the saved size a second time
    ''' now that the panel is hidden, syncs the nav highlight and tries chat auto-login, with any
    ''' error swallowed.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            HideRightPanel(False)
            ApplySavedWindowSize()
            UpdateNavSelection()
            TryAutoLoginChat()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Form1_Layout(sender As Object, e As LayoutEventArgs) Handles MyBase.Layout
        PositionQuickRegister()
    End Sub

    ''' <summary>
    ''' Records the sizes the layout code restores later, then, in free mode with the right panel
    ''' hidden, refreshes the minimum size.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        Try
            Dim state As FormWindowState = Me.WindowState
            ' Minimized to Normal gives True; Maximized to Normal or Normal to Normal gives False.
            ' The stored state is updated before the Minimized early return, so a later restore is
            ' still detected.
            Dim restoredFromMinimized As Boolean = _lastWindowState = FormWindowState.Minimized AndAlso state = FormWindowState.Normal
            _lastWindowState = state
            If state = FormWindowState.Minimized Then
                Return
            End If
            ' Sizes are tracked only in Normal state and never during programmatic resizes; the
            ' height is stored only while the dialpad is expanded.
            If state = FormWindowState.Normal AndAlso Not _suppressSizeTracking Then
                If Not _dialpadCollapsed Then
                    _expandedLeftHeight = Me.Height
                End If
                ' With the panel hidden in free mode, only widths above the collapsed width count:
                ' if the collapsed width is 360, dragging to 500 stores 500, while 360 itself
                ' leaves the old value.
                If pnlRight Is Nothing OrElse pnlRight.Visible Then
                    _expandedWidth = Me.Width
                ElseIf _freeWindowModeEnabled Then
                    Dim collapsedWidth As Integer = GetCollapsedWindowWidth()
                    If Me.Width > collapsedWidth Then
                        _expandedWidth = Me.Width
                    End If
                End If
            End If
            ' The steps below apply only in free mode with the right panel hidden and no
            ' constraint update running.
            If _updatingWindowConstraints Then
                Return
            End If
            If Not _freeWindowModeEnabled Then
                Return
            End If
            If pnlRight IsNot Nothing AndAlso pnlRight.Visible Then
                Return
            End If
            UpdateFreeModeMinimumSize()
            ' After a restore from minimized, a layout sync is queued rather than run inside this
            ' event.
            If restoredFromMinimized Then
                QueueRestoreLayoutSync()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Form1_Layout calls this, and changing Parent or Location raises Layout again, so
    ''' _positioningQuickRegister stops the recursion. The Finally always clears it, even after an
    ''' error.
    ''' </summary>
    Private Sub PositionQuickRegister()
        If Not _positioningQuickRegister AndAlso btnQuickRegister IsNot Nothing AndAlso mnuMain IsNot Nothing AndAlso btnQuickRegister.Visible Then
            _positioningQuickRegister = True
            Try
                btnQuickRegister.Parent = Me
                btnQuickRegister.BringToFront()
                Dim spacing As Integer = 10
                ' Centres the button vertically on the menu bar, never above y=2: a menu bar of 24
                ' and a button of 20 give 2, and a button of 30 gives (24-30)\2 = -3, which is
                ' clamped to 2.
                Dim buttonY As Integer = Math.Max(2, (mnuMain.Height - btnQuickRegister.Height) \ 2)
                ' Pins the button 10 pixels from the right edge of the client area: a client width
                ' of 400 and a button width of 100 give 290, and in very narrow windows it is
                ' clamped to 0.
                Dim buttonX As Integer = Math.Max(0, Me.ClientSize.Width - btnQuickRegister.Width - spacing)
                btnQuickRegister.Location = New Point(buttonX, buttonY)
            Catch ex As Exception
            Finally
                _positioningQuickRegister = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The online dot and the status label share this handler, and whichever was clicked becomes
    ''' the anchor for the status menu.
    ''' </summary>
    Private Sub lblRegStatus_Click(sender As Object, e As EventArgs) Handles pnlOnlineDot.Click, lblRegStatus.Click
        Try
            Dim anchorControl As Control = TryCast(sender, Control)
            ShowStatusMenu(anchorControl)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tries the primary embedded logo resource, then the fallback name; if neither exists or
    ''' loading fails, the picture box keeps no image.
    ''' </summary>
    Private Sub LoadLogo()
        Try
            Try
                Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
                Dim resourceName As String = "OmniPhone.icon.png"
                Dim logoStream As Stream = asm.GetManifestResourceStream(resourceName)
                If logoStream Is Nothing Then
                    resourceName = "OmniPhone.zaldefen_logo_4.png"
                    logoStream = asm.GetManifestResourceStream(resourceName)
                End If
                If logoStream IsNot Nothing Then
                    ' An image read from a stream needs the stream while it is drawn, so the logo
                    ' keeps a copy and the stream can close.
                    Using logoStream
                        Using loaded = Image.FromStream(logoStream)
                            pbLogo.Image = New Bitmap(loaded)
                        End Using
                    End Using
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            MessageBox.Show("Audio Init Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the new indices, applies them to the running audio service when it exists, and
    ''' persists them at once through SettingsHelper.
    ''' </summary>
    Private Sub OnAudioDeviceChanged(micIndex As Integer, spkIndex As Integer)
        _micIndex = micIndex
        _spkIndex = spkIndex
        _audioService?.ChangeDevices(micIndex, spkIndex)
        SettingsHelper.SaveAudioDeviceSettings(micIndex, spkIndex)
    End Sub

    Private Sub OnVolumeChanged(volume As Integer)
    End Sub

    ''' <summary>
    ''' This handler and the two after it each update their fields, then write all registry-backed
    ''' settings through SaveRegistrySettings.
    ''' </summary>
    Private Sub OnRingtoneChanged(path As String)
        _ringtonePath = path
        SaveRegistrySettings()
    End Sub

    Private Sub OnExternalAppChanged(path As String, args As String, enabled As Boolean)
        _externalAppPath = path
        _externalAppArgs = args
        _externalAppEnabled = enabled
        SaveRegistrySettings()
    End Sub

    Private Sub OnNotificationSoundChanged(enabled As Boolean)
        _notificationSoundEnabled = enabled
        SaveRegistrySettings()
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' First close while registered: the close is cancelled, SIP unregistration starts, and
        ' after FormCloseTimeoutMs the form closes again. That second pass sees _isExiting and
        ' falls through to shutdown.
        If _isRegistered AndAlso Not _isExiting Then
            e.Cancel = True
            _isExiting = True
            lblStatus.Text = "Unregistering..."
            lblStatus.BackColor = Color.Orange
            Try
                _sipService?.Unregister()
            Catch ex As Exception
            End Try
            ' The continuation runs off the UI thread, so the flag reset and Close are marshalled
            ' back through Invoke.
            Task.Delay(AppSettings.FormCloseTimeoutMs).ContinueWith(Sub(t As Task)
                                                                        Me.Invoke(New Action(Sub()
                                                                                                 _isRegistered = False
                                                                                                 Me.Close()
                                                                                             End Sub))
                                                                    End Sub)
            Return
        End If
        ' Reached directly when not registered, or on the delayed second pass: the size is saved,
        ' keep-alive stopped and SIP shut down before the pending incoming-ring timeout is
        ' cancelled.
        SaveWindowSizeToRegistry()
        Try
            tmrKeepAlive?.Stop()
        Catch ex As Exception
        End Try
        _sipService?.Shutdown()
        CancelIncomingRingTimeout()
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As EventArgs) Handles mnuSettings.Click
        ShowSettingsForm("audio")
    End Sub

    ''' <summary>
    ''' Ignores check-state changes made by ApplyWindowMode itself, and applies and saves only
    ''' changes from the menu.
    ''' </summary>
    Private Sub OnFreeWindowModeChanged(sender As Object, e As EventArgs)
        If Not _syncingWindowModeMenu Then
            Dim menuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If menuItem IsNot Nothing Then
                ApplyWindowMode(menuItem.Checked, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes effect at once through TopMost and is saved immediately, with no separate apply step.
    ''' </summary>
    Private Sub OnAlwaysOnTopChanged(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If menuItem IsNot Nothing Then
            _alwaysOnTopEnabled = menuItem.Checked
            Me.TopMost = _alwaysOnTopEnabled
            SettingsHelper.SaveAlwaysOnTopEnabled(_alwaysOnTopEnabled)
        End If
    End Sub

    ''' <summary>
    ''' Switches between the sizable free mode and the fixed-border mode, relays out the panels,
    ''' corrects the width, and optionally saves the choice.
    ''' </summary>
    Private Sub ApplyWindowMode(enabled As Boolean, Optional persist As Boolean = True)
        Try
            _freeWindowModeEnabled = enabled
            If _mnuFreeWindowMode IsNot Nothing AndAlso _mnuFreeWindowMode.Checked <> enabled Then
                _syncingWindowModeMenu = True
                Try
                    _mnuFreeWindowMode.Checked = enabled
                Finally
                    _syncingWindowModeMenu = False
                End Try
            End If
            If enabled Then
                Me.FormBorderStyle = FormBorderStyle.Sizable
                ' Free mode keeps a positive minimum height: the base minimum height when one was
                ' captured, otherwise 280. For example, a base size of Empty gives 280.
                If MinimumSize.Height <= 0 Then
                    Dim minHeight As Integer = If(_baseMinimumSize <> Size.Empty AndAlso _baseMinimumSize.Height > 0, _baseMinimumSize.Height, 280)
                    MinimumSize = New Size(MinimumSize.Width, minHeight)
                End If
            Else
                Me.FormBorderStyle = FormBorderStyle.FixedSingle
                Me.MaximizeBox = False
                ' Fixed mode restores the minimum size captured at start-up, or clears it, and
                ' reapplies the compact layout if the dialpad is collapsed.
                If _baseMinimumSize <> Size.Empty Then
                    MinimumSize = _baseMinimumSize
                Else
                    MinimumSize = Size.Empty
                End If
                If _dialpadCollapsed Then
                    UpdateCompactLayout(True)
                End If
            End If
            ApplyMainPanelLayout()
            ' Width changes below are suppressed from SizeChanged tracking; the Finally re-enables
            ' tracking even if one of them throws.
            _suppressSizeTracking = True
            Try
                If _freeWindowModeEnabled Then
                    UpdateFreeModeMinimumSize()
                    ' With the panel hidden the window snaps to the collapsed width; otherwise it
                    ' only grows, to at least the expanded width. A width of 420 with 640 recorded
                    ' becomes 640, while 700 stays 700.
                    If pnlRight IsNot Nothing AndAlso Not pnlRight.Visible Then
                        Me.Width = GetCollapsedWindowWidth()
                    ElseIf _expandedWidth > 0 Then
                        Me.Width = Math.Max(Me.Width, _expandedWidth)
                    End If
                ElseIf pnlRight IsNot Nothing AndAlso Not pnlRight.Visible Then
                    Me.Width = GetCollapsedWindowWidth()
                End If
            Finally
                _suppressSizeTracking = False
            End Try
            If persist Then
                SettingsHelper.SaveFreeWindowModeEnabled(_freeWindowModeEnabled)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Goes through FormClosing, so the unregister-then-close path applies when registered.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        Dim version As String = GetCurrentAppVersion()
        Dim message As String = String.Format("OmniPhone v{0}{1}VoIP SIP Client{2}{3}© 2025 ZaldeFen", version, Environment.NewLine, Environment.NewLine, Environment.NewLine)
        If _updateAvailable Then
            message &= String.Format("{0}{1}Доступна новая версия: v{2}", Environment.NewLine, Environment.NewLine, _updateLatestVersion)
        End If
        MessageBox.Show(message, "About OmniPhone", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Chat is disconnected before its service and socket are disposed. The SIP service,
    ''' constructed with the audio service, is disposed before it, and the toast is closed and
    ''' cleared last.
    ''' </summary>
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        DisconnectChat()
        _chatService?.Dispose()
        _chatWebSocket?.Dispose()
        SvgIconCache.DisposeAll()
        _sipService?.Dispose()
        _audioService?.Dispose()
        Try
            If _notificationToast IsNot Nothing Then
                _notificationToast.Close()
                _notificationToast.Dispose()
                _notificationToast = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the right panel, makes only the chosen view's panel visible, resets the header to its
    ''' default style, then runs that view's setup and refresh. Every selection reruns that setup,
    ''' not just the first.
    ''' </summary>
    Private Sub SelectView(view As MainView)
        ShowRightPanel()
        _currentView = view
        pnlViewCalls.Visible = (view = MainView.Calls)
        ' The outbound panel and button can be Nothing, so they are null-checked here and in
        ' UpdateNavSelection.
        If pnlViewOutbound IsNot Nothing Then
            pnlViewOutbound.Visible = (view = MainView.Outbound)
        End If
        pnlViewContacts.Visible = (view = MainView.Contacts)
        pnlViewHistory.Visible = (view = MainView.History)
        pnlViewMessages.Visible = (view = MainView.Messages)
        pnlViewStats.Visible = (view = MainView.Stats)
        pnlRightHeader.BackColor = AppTheme.BluePrimary
        lblRightTitle.Visible = True
        lblRightTitle.AutoSize = True
        lblRightTitle.Dock = DockStyle.None
        lblRightTitle.TextAlign = ContentAlignment.TopLeft
        lblRightTitle.ForeColor = Color.White
        lblRightTitle.Location = New Point(20, 2)
        Select Case view
            Case MainView.Calls
                lblRightTitle.Text = "Активные звонки"
            Case MainView.Outbound
                lblRightTitle.Text = "Обзвон"
                InitializeOutboundView()
                LoadOutboundCampaignsAsync()
                If pnlViewOutbound IsNot Nothing Then
                    pnlViewOutbound.Visible = True
                End If
            Case MainView.Contacts
                lblRightTitle.Text = "Контакты"
                InitializeContactsView()
                LoadContactsFromServerAsync(False)
            Case MainView.History
                lblRightTitle.Text = "Журнал звонков"
                InitializeHistoryView()
                RefreshHistoryView()
            Case MainView.Messages
                ' The messages view hides the header entirely and asks for a chat login when not
                ' logged in; every other view turns the header back on below.
                lblRightTitle.Visible = False
                pnlRightHeader.Visible = False
                If Not _isChatLoggedIn Then
                    ShowChatLogin()
                End If
            Case MainView.Stats
                lblRightTitle.Text = "Персональная статистика"
                pnlRightHeader.BackColor = AppTheme.BluePrimary
                lblRightTitle.ForeColor = AppTheme.TextLight
                lblRightTitle.AutoSize = True
                lblRightTitle.Dock = DockStyle.None
                lblRightTitle.TextAlign = ContentAlignment.MiddleLeft
                lblRightTitle.Location = New Point(20, 2)
                InitializeStatsBars()
                RefreshStatsView()
        End Select
        If view <> MainView.Messages Then
            pnlRightHeader.Visible = True
        End If
        UpdateNavSelection()
    End Sub

    ''' <summary>
    ''' Clears every nav button to the unselected look, then highlights the one for _currentView.
    ''' When the right panel is hidden, none stay highlighted.
    ''' </summary>
    Private Sub UpdateNavSelection()
        Dim navColor As Color = AppTheme.BluePrimary
        Dim navButtons As New List(Of Button) From {btnNavPhone, btnNavContacts, btnNavHistory, btnNavMessages, btnNavStats}
        If btnNavOutbound IsNot Nothing Then
            ' The outbound button, when present, goes second in the list, after the phone button.
            navButtons.Insert(1, btnNavOutbound)
        End If
        Dim selected As Button
        For Each navButton As Button In navButtons
            navButton.BackColor = Color.White
            navButton.ForeColor = navColor
            SetNavButtonIcon(navButton, False)
        Next
        If pnlRight Is Nothing OrElse pnlRight.Visible Then
            selected = btnNavPhone
            Select Case _currentView
                Case MainView.Calls
                    selected = btnNavPhone
                Case MainView.Outbound
                    ' Without an outbound button, the phone button carries the highlight for that
                    ' view.
                    selected = If(btnNavOutbound, btnNavPhone)
                Case MainView.Contacts
                    selected = btnNavContacts
                Case MainView.History
                    selected = btnNavHistory
                Case MainView.Messages
                    selected = btnNavMessages
                Case MainView.Stats
                    selected = btnNavStats
            End Select
            selected.BackColor = navColor
            selected.ForeColor = Color.White
            SetNavButtonIcon(selected, True)
        End If
    End Sub

    Private Sub btnNavPhone_Click(sender As Object, e As EventArgs) Handles btnNavPhone.Click
        ToggleView(MainView.Calls)
    End Sub

    Private Sub btnNavContacts_Click(sender As Object, e As EventArgs) Handles btnNavContacts.Click
        ToggleView(MainView.Contacts)
    End Sub

    Private Sub btnNavHistory_Click(sender As Object, e As EventArgs) Handles btnNavHistory.Click
        ToggleView(MainView.History)
    End Sub

    Private Sub btnNavMessages_Click(sender As Object, e As EventArgs) Handles btnNavMessages.Click
        ToggleView(MainView.Messages)
    End Sub

    Private Sub btnNavStats_Click(sender As Object, e As EventArgs) Handles btnNavStats.Click
        ToggleView(MainView.Stats)
    End Sub

    ''' <summary>
    ''' Clicking the button of the view already shown collapses the right panel; any other click
    ''' selects that view, reopening the panel if needed.
    ''' </summary>
    Private Sub ToggleView(view As MainView)
        Try
            If pnlRight IsNot Nothing AndAlso pnlRight.Visible AndAlso _currentView = view Then
                HideRightPanel(True)
                UpdateNavSelection()
                Return
            End If
            SelectView(view)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub InitializeMainScreen()
        ' The flag is set before any work, so a failed or early-returning run is never retried,
        ' even when the header or body panel is missing.
        If Not _mainScreenInitialized Then
            _mainScreenInitialized = True
            Try
                If pnlLeftHeader Is Nothing OrElse pnlLeftBody Is Nothing Then
                    Return
                End If
                pnlLeftHeader.BackColor = Color.White
                pnlLeftHeader.Height = ScalePx(68)
                pnlLeftHeader.Padding = New Padding(ScalePx(8), ScalePx(8), ScalePx(8), ScalePx(8))
                pnlLeftBody.BackColor = AppTheme.BackgroundLight
                pnlLeftBody.Padding = New Padding(ScalePx(8), ScalePx(8), ScalePx(8), ScalePx(8))
                If pnlNavBar IsNot Nothing Then
                    pnlNavBar.Height = ScalePx(54)
                End If
            Catch ex As Exception
            End Try
            Try
                InitializeMainHeaderCards()
                InitializeDialpadToggle()
                InitializeMainNumberPanel()
                InitializeStatusBanner()
                InitializeCallBanner()
                InitializeSecondLinePanel()
                InitializeCallCards()
                StyleDialpadButtons()
                EnsureNumberPlaceholder()
                SetDialpadCollapsed(False)
                ReorderMainPanels()
                ' The expanded height and base minimum size are captured only if still unset, so
                ' later calls keep the first values that SizeChanged and ApplyWindowMode rely on.
                If _expandedLeftHeight <= 0 Then
                    _expandedLeftHeight = Me.Height
                End If
                If _baseMinimumSize = Size.Empty Then
                    _baseMinimumSize = MinimumSize
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the left header's contents with a two-column table in which the status card and the
    ''' account card each take half the width.
    ''' </summary>
    Private Sub InitializeMainHeaderCards()
        If pnlLeftHeader IsNot Nothing Then
            Dim headerTable As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 1,
                .Padding = New Padding(ScalePx(4), 0, ScalePx(4), 0),
                .BackColor = Color.White
            }
            headerTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            headerTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            headerTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            Dim statusCard As Panel = BuildStatusCard()
            Dim accountCard As Panel = BuildAccountCard()
            headerTable.Controls.Add(statusCard, 0, 0)
            headerTable.Controls.Add(accountCard, 1, 0)
            pnlLeftHeader.Controls.Clear()
            pnlLeftHeader.Controls.Add(headerTable)
        End If
    End Sub

End Class
