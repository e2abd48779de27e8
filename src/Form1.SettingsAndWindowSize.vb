' Loads and saves the form's persisted settings, opens the settings-related dialogs, and manages
' the window width as the right-hand panel is shown or hidden. Settings flow from SettingsHelper
' into form fields at load time, and each dialog or change handler writes back only the values it
' touched; window size is persisted separately by SaveWindowSizeToRegistry. Width handling rests
' on three remembered values: the left panel's default width, the expanded width used while the
' right panel is visible, and the saved window size. GetCollapsedWindowWidth derives the narrow
' width from the first of these. Resizes made here raise _suppressSizeTracking for their duration,
' and QueueRestoreLayoutSync defers a layout pass to the message loop.
Imports OmniPhone.Services


Partial Public Class Form1
    Inherits Form

#Region "Fields"

    ''' <summary>
    ''' When this panel is visible, ShowCallTagPanel is called again after each show or hide of the
    ''' right panel.
    ''' </summary>
    Private _callTagPanel As Panel

    ' === Services ===
    Private _recordingService As CallRecordingService

    ' === Settings state ===

    Private _settingsForm As SettingsForm

    ' === Timers ===
    Private WithEvents tmrKeepAlive As Timer

    ' === UI layout state ===
    Private _expandedLeftHeight As Integer
    ''' <summary>
    ''' Restored as MinimumSize by ShowRightPanel when the dialpad is collapsed, and used as the
    ''' height fallback in UpdateFreeModeMinimumSize.
    ''' </summary>
    Private _baseMinimumSize As Size

#End Region

#Region "Methods"

    ''' <summary>Loads all local settings from the application config.</summary>
    Private Sub LoadRegistrySettings()
        ' An exception stops loading at that point: fields assigned before it keep their loaded
        ' values, and later fields keep whatever they held before.
        Try
            _ringtonePath = SettingsHelper.LoadRingtone()
            _externalAppEnabled = SettingsHelper.LoadExternalAppEnabled()
            _externalAppPath = SettingsHelper.LoadExternalAppPath()
            _externalAppArgs = SettingsHelper.LoadExternalAppArgs()
            _externalAppTrigger = SettingsHelper.LoadExternalAppTrigger()
            ' An enabled external app always loads with trigger 1, e.g. a stored trigger of 2
            ' becomes 1 in memory; the change is written back only on the next save.
            If _externalAppEnabled AndAlso _externalAppTrigger <> 1 Then
                _externalAppTrigger = 1
            End If
            _notificationSoundEnabled = SettingsHelper.LoadNotificationSoundEnabled()
            _callEndedSoundEnabled = SettingsHelper.LoadCallEndedSoundEnabled()
            _freeWindowModeEnabled = SettingsHelper.LoadFreeWindowModeEnabled()
            _alwaysOnTopEnabled = SettingsHelper.LoadAlwaysOnTopEnabled()
            _recordingRetentionDays = SettingsHelper.LoadRecordingRetentionDays()
            _callHistoryRetentionDays = SettingsHelper.LoadCallHistoryRetentionDays()
            _micIndex = SettingsHelper.LoadMicrophoneIndex()
            _spkIndex = SettingsHelper.LoadSpeakerIndex()

            ' Load saved window size
            Dim savedWidth = SettingsHelper.LoadWindowWidth()
            Dim savedHeight = SettingsHelper.LoadWindowHeight()
            ' Both dimensions must be positive, otherwise _savedWindowSize keeps its prior value;
            ' ApplySavedWindowSize treats Size.Empty as nothing saved.
            If savedWidth > 0 AndAlso savedHeight > 0 Then
                _savedWindowSize = New Size(savedWidth, savedHeight)
            End If

            ' Load persisted expanded width
            Dim savedExpandedWidth = SettingsHelper.LoadExpandedWindowWidth()
            ' Prefers its own stored value, then the saved window width; if neither is positive,
            ' _expandedWidth is left for the show and apply methods to fill from the live width.
            If savedExpandedWidth > 0 Then
                _expandedWidth = savedExpandedWidth
            ElseIf _savedWindowSize.Width > 0 Then
                _expandedWidth = _savedWindowSize.Width
            End If
        Catch ex As Exception
            ' Ignore load errors, use defaults
        End Try
    End Sub

    ''' <summary>Saves all local settings to the application config.</summary>
    Private Sub SaveRegistrySettings()
        ' Groups are saved in order, and an exception in one call silently skips all later groups.
        Try
            SettingsHelper.SaveSipSettings(_sipServer, _sipUser, _sipPassword, _sipPort, _sipTransportType, _ringtonePath)
            SettingsHelper.SaveExternalAppSettings(_externalAppPath, _externalAppArgs, _externalAppEnabled, _externalAppTrigger)
            SettingsHelper.SaveNotificationSettings(_notificationSoundEnabled)
            SettingsHelper.SaveCallEndedSoundEnabled(_callEndedSoundEnabled)
            SettingsHelper.SaveFreeWindowModeEnabled(_freeWindowModeEnabled)
            SettingsHelper.SaveRecordingRetentionDays(_recordingRetentionDays)
            SettingsHelper.SaveCallHistoryRetentionDays(_callHistoryRetentionDays)
            SettingsHelper.SaveAudioDeviceSettings(_micIndex, _spkIndex)
            ' Note: Window size is saved separately in SaveWindowSizeToRegistry
        Catch ex As Exception
            ' Ignore save errors
        End Try
    End Sub

    ''' <summary>Handles external application settings changes from the Integration dialog.</summary>
    Private Sub OnExternalAppChanged(path As String, args As String, enabled As Boolean, trigger As Integer)
        ' Unlike ShowIntegrationForm, this path persists every setting through
        ' SaveRegistrySettings, not just the external app values.
        _externalAppPath = path
        _externalAppArgs = args
        _externalAppEnabled = enabled
        _externalAppTrigger = trigger
        SaveRegistrySettings()
    End Sub

    ''' <summary>Handles recording retention period changes from the Call Tracking settings tab.</summary>
    Private Sub OnRecordingRetentionChanged(days As Integer)
        ' Clamps to the range MinRetentionDays through 365; with a minimum below 365, 400 becomes
        ' 365 and 0 becomes the minimum.
        _recordingRetentionDays = Math.Max(AppSettings.MinRetentionDays, Math.Min(365, days))
        SettingsHelper.SaveRecordingRetentionDays(_recordingRetentionDays)
        ' Run cleanup immediately so local files are deleted right away
        Services.RecordingUploadService.CleanupRetention(_recordingRetentionDays)
    End Sub

    ''' <summary>Handles call history retention changes from the Call Tracking settings tab.</summary>
    Private Sub OnCallHistoryRetentionChanged(days As Integer)
        ' Same clamp as recording retention; the value is saved even when no history service
        ' exists.
        _callHistoryRetentionDays = Math.Max(AppSettings.MinRetentionDays, Math.Min(365, days))
        SettingsHelper.SaveCallHistoryRetentionDays(_callHistoryRetentionDays)
        If _historyService IsNot Nothing Then
            _historyService.CleanupRetentionDays(_callHistoryRetentionDays)
            ' Caches are cleared after the cleanup and before the refresh, so the refreshed view
            ' is built after the pruning.
            ResetHistoryCaches()
            RefreshHistoryView()
        End If
    End Sub

    ''' <summary>
    ''' Normalises the requested mode, stores it only when it is a valid change, then creates or
    ''' drops the local recording service according to AppSettings.LocalRecordingEnabled and passes
    ''' it to the SIP service.
    ''' </summary>
    Private Sub ApplyRecordingMode(mode As String)
        Try
            ' Blank or Nothing keeps the current mode; anything else is trimmed and lower-cased,
            ' e.g. " Stereo " becomes "stereo".
            Dim effectiveMode = If(String.IsNullOrWhiteSpace(mode), AppSettings.RecordingMode, mode.Trim().ToLowerInvariant())
            ' Only a changed value matching mono or stereo is stored; an unknown string leaves the
            ' setting alone, but the service update below still runs.
            If effectiveMode <> AppSettings.RecordingMode AndAlso
               (String.Equals(effectiveMode, AppSettings.RecordingModeMono, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(effectiveMode, AppSettings.RecordingModeStereo, StringComparison.OrdinalIgnoreCase)) Then
                AppSettings.RecordingMode = effectiveMode
            End If

            ' An existing service is reused rather than replaced; disabling simply drops the
            ' reference.
            If AppSettings.LocalRecordingEnabled Then
                If _recordingService Is Nothing Then
                    _recordingService = New CallRecordingService()
                End If
            Else
                _recordingService = Nothing
            End If

            ' The SIP service receives the current instance, which is Nothing when local recording
            ' is disabled.
            If _sipService IsNot Nothing Then
                _sipService.SetRecordingService(_recordingService)
            End If
        Catch ex As Exception
            ' Ignore recording mode refresh errors
        End Try
    End Sub

    ''' <summary>Shows a modal dialog while preserving this window's current topmost state.</summary>
    Private Function ShowDialogSafe(form As Form) As DialogResult
        ' Copies this window's TopMost so the dialog matches an always-on-top owner, and passes Me
        ' as owner so the dialog is modal to this form.
        form.TopMost = MyBase.TopMost
        Return form.ShowDialog(Me)
    End Function

    ''' <summary>Shows the Settings dialog.</summary>
    Private Sub ShowSettingsForm(Optional tab As String = "audio")
        ' Stored values are pushed in only when the form is created; a reused form keeps its own
        ' state, which the change events have already mirrored into the fields.
        If _settingsForm Is Nothing OrElse _settingsForm.IsDisposed Then
            _settingsForm = New SettingsForm()
            ' Initialize with stored values
            _settingsForm.RingtonePath = _ringtonePath
            _settingsForm.SetMicrophoneIndex(_micIndex)
            _settingsForm.SetSpeakerIndex(_spkIndex)
            _settingsForm.RecordingRetentionDays = _recordingRetentionDays
            _settingsForm.CallHistoryRetentionDays = _callHistoryRetentionDays
            ' Wire up events
            AddHandler _settingsForm.AudioDeviceChanged, AddressOf OnAudioDeviceChanged
            AddHandler _settingsForm.VolumeChanged, AddressOf OnVolumeChanged
            AddHandler _settingsForm.RingtoneChanged, AddressOf OnRingtoneChanged
            AddHandler _settingsForm.RecordingRetentionChanged, AddressOf OnRecordingRetentionChanged
            AddHandler _settingsForm.CallHistoryRetentionChanged, AddressOf OnCallHistoryRetentionChanged
        End If
        ' Defaults to the "audio" tab when no tab is named.
        _settingsForm.SelectTab(tab)
        ' The dialog result is ignored because changes arrive through the handlers wired above
        ' while the dialog is open.
        ShowDialogSafe(_settingsForm)
    End Sub

    ''' <summary>Shows the Integration dialog for external app settings.</summary>
    Private Sub ShowIntegrationForm()
        ' The Using block disposes the dialog on every path; Cancel or close leaves all four
        ' fields untouched.
        Using dlg As New IntegrationForm(_externalAppPath, _externalAppArgs, _externalAppEnabled, _externalAppTrigger)
            If ShowDialogSafe(dlg) = DialogResult.OK Then
                _externalAppPath = dlg.ExternalAppPath
                _externalAppArgs = dlg.ExternalAppArgs
                _externalAppEnabled = dlg.ExternalAppEnabled
                ' Saves only the external app group, unlike OnExternalAppChanged, which saves
                ' every setting.
                _externalAppTrigger = dlg.ExternalAppTrigger
                ' Save immediately
                SettingsHelper.SaveExternalAppSettings(_externalAppPath, _externalAppArgs, _externalAppEnabled, _externalAppTrigger)
            End If
        End Using
    End Sub

    ''' <summary>Shows the Notification dialog for sound settings.</summary>
    Private Sub ShowNotificationForm()
        ' Both sound flags are copied and saved only on OK; any other result discards the dialog's
        ' values.
        Using dlg As New NotificationForm(_notificationSoundEnabled, _callEndedSoundEnabled)
            If ShowDialogSafe(dlg) = DialogResult.OK Then
                _notificationSoundEnabled = dlg.NotificationSoundEnabled
                _callEndedSoundEnabled = dlg.CallEndedSoundEnabled
                SettingsHelper.SaveNotificationSettings(_notificationSoundEnabled)
                SettingsHelper.SaveCallEndedSoundEnabled(_callEndedSoundEnabled)
            End If
        End Using
    End Sub

    ''' <summary>Ensures the left panel has a sensible default width before the right panel is first shown.</summary>
    Private Sub EnsureLeftPanelDefaultWidth()
        ' Captured once, the first time it is unset and the panel exists, and never below 280: a
        ' 250-wide panel yields 280, a 300-wide one yields 300.
        If _leftPanelDefaultWidth <= 0 AndAlso pnlLeft IsNot Nothing Then
            _leftPanelDefaultWidth = Math.Max(280, pnlLeft.Width)
        End If
    End Sub

    ''' <summary>Applies saved window size from registry, or uses defaults for new installations.</summary>
    Private Sub ApplySavedWindowSize()
        Try
            ' Only apply saved size if we have valid saved dimensions
            If _savedWindowSize = Size.Empty Then
                Return
            End If

            ' Apply saved size, no smaller than the minimums
            Dim minW = If(MinimumSize.Width > 0, MinimumSize.Width, 320)
            Dim minH = If(MinimumSize.Height > 0, MinimumSize.Height, 280)

            Dim targetH = Math.Max(_savedWindowSize.Height, minH)
            ' Switches to Normal before resizing so the assigned Size becomes the actual window
            ' size.
            If WindowState <> FormWindowState.Normal Then
                WindowState = FormWindowState.Normal
            End If

            _suppressSizeTracking = True
            Try
                ' With the right panel hidden, width comes from the layout rather than the saved
                ' value; e.g. saved 900x600 with a 280 left panel and 16 px chrome gives Max(320,
                ' 296) = 320 by 600.
                If pnlRight IsNot Nothing AndAlso Not pnlRight.Visible Then
                    Dim collapsedWidth = GetCollapsedWindowWidth()
                    Size = New Size(collapsedWidth, targetH)
                Else
                    Dim targetW = Math.Max(_savedWindowSize.Width, minW)
                    Size = New Size(targetW, targetH)
                    ' Seeds the expanded width from the applied width only when nothing was
                    ' loaded.
                    If _expandedWidth <= 0 Then
                        _expandedWidth = targetW
                    End If
                End If
            Finally
                _suppressSizeTracking = False
            End Try
            ' Recorded in both branches so a collapsed dialpad can later restore or save this
            ' height.
            _expandedLeftHeight = targetH
        Catch ex As Exception
            ' Silently ignore - will use form's default size
        End Try
    End Sub

    ''' <summary>Saves the current window size to the registry for next launch.</summary>
    Private Sub SaveWindowSizeToRegistry()
        Try
            ' RestoreBounds is used while maximized or minimized so the normal-state size is saved
            ' instead of the current bounds.
            Dim windowBounds = If(WindowState = FormWindowState.Normal, Me.Bounds, Me.RestoreBounds)

            Dim windowWidth = windowBounds.Width
            Dim windowHeight = windowBounds.Height

            ' A collapsed window saves its expanded width instead, e.g. a 320-wide window with
            ' _expandedWidth 900 saves 900, so the next launch reopens wide.
            If pnlRight IsNot Nothing AndAlso Not pnlRight.Visible AndAlso _expandedWidth > 0 Then
                windowWidth = _expandedWidth
            End If
            ' When dialpad is collapsed, use the stored expanded height so the window isn't saved too short
            If _dialpadCollapsed AndAlso _expandedLeftHeight > 0 Then
                windowHeight = _expandedLeftHeight
            End If

            If windowWidth > 0 AndAlso windowHeight > 0 Then
                SettingsHelper.SaveWindowSize(windowWidth, windowHeight)
            End If

            ' Saved as its own setting, falling back to the window width when no expanded width is
            ' known.
            Dim expandedWidth = If(_expandedWidth > 0, _expandedWidth, windowWidth)
            If expandedWidth > 0 Then
                SettingsHelper.SaveExpandedWindowWidth(expandedWidth)
            End If
        Catch ex As Exception
            ' Silently ignore save errors
        End Try
    End Sub

    ''' <summary>Gets the width used when the record panel is hidden.</summary>
    Private Function GetCollapsedWindowWidth() As Integer
        ' Width minus ClientSize.Width is the non-client frame width; e.g. left 280 plus frame 16
        ' gives 296, raised to the 320 floor.
        EnsureLeftPanelDefaultWidth()
        Dim chromeWidth = Width - ClientSize.Width
        Return Math.Max(320, _leftPanelDefaultWidth + chromeWidth)
    End Function

    ''' <summary>Updates minimum window size based on current layout.
    ''' Free mode only affects minimum size; visibility of the RHS panel is unchanged.</summary>
    Private Sub UpdateFreeModeMinimumSize()
        ' No-op outside free mode, and the flag blocks re-entry while this method changes
        ' MinimumSize, MaximizeBox, WindowState and Width.
        If Not _freeWindowModeEnabled OrElse _updatingWindowConstraints Then
            Return
        End If

        _updatingWindowConstraints = True
        Try
            Dim minH = MinimumSize.Height
            If minH <= 0 Then
                ' Height falls back from the current minimum to _baseMinimumSize, then to 280.
                minH = If(_baseMinimumSize <> Size.Empty AndAlso _baseMinimumSize.Height > 0, _baseMinimumSize.Height, 280)
            End If

            If pnlRight IsNot Nothing AndAlso pnlRight.Visible Then
                ' Expanded: minimum width is at least 480 and maximize is allowed.
                Dim minW = Math.Max(AppSettings.MinFormWidth, 480)
                Dim targetMin = New Size(minW, minH)
                If MinimumSize <> targetMin Then
                    MinimumSize = targetMin
                End If

                If Not MyBase.MaximizeBox Then
                    MyBase.MaximizeBox = True
                End If
            Else
                ' Collapsed: the minimum width equals the collapsed width, maximize is disabled, a
                ' maximized window is restored, and the width is snapped, so only the height stays
                ' resizable.
                Dim minW = GetCollapsedWindowWidth()
                Dim targetMin = New Size(minW, minH)
                If MinimumSize <> targetMin Then
                    MinimumSize = targetMin
                End If

                If MyBase.MaximizeBox Then
                    MyBase.MaximizeBox = False
                End If

                If WindowState = FormWindowState.Maximized Then
                    WindowState = FormWindowState.Normal
                End If

                If Width <> minW Then
                    Width = minW
                End If
            End If
        Finally
            _updatingWindowConstraints = False
        End Try
    End Sub

    ''' <summary>
    ''' The pending flag coalesces repeated requests into one posted callback; it is cleared at the
    ''' start of the callback, so a request made during it can queue another.
    ''' </summary>
    Private Sub QueueRestoreLayoutSync()
        If _pendingRestoreLayoutSync OrElse IsDisposed Then
            Return
        End If

        _pendingRestoreLayoutSync = True
        ' BeginInvoke runs the sync later on the UI thread, after the current resize or restore
        ' has finished.
        BeginInvoke(New MethodInvoker(Sub()
                                          _pendingRestoreLayoutSync = False
                                          Try
                                              ' Skips the pass once the form is disposed or if it
                                              ' is maximized or minimized when the callback runs.
                                              If IsDisposed OrElse WindowState <> FormWindowState.Normal Then
                                                  Return
                                              End If

                                              ApplyMainPanelLayout()

                                              ' Only free mode with the panel hidden re-snaps the
                                              ' width and refreshes the constraints.
                                              If _freeWindowModeEnabled AndAlso pnlRight IsNot Nothing AndAlso Not pnlRight.Visible Then
                                                  Dim collapsedWidth = GetCollapsedWindowWidth()
                                                  If Width <> collapsedWidth Then
                                                      Width = collapsedWidth
                                                  End If
                                                  UpdateFreeModeMinimumSize()
                                              End If

                                              ' Forces layout on the root panel first, then on the
                                              ' form, so the docking changes take effect
                                              ' immediately.
                                              If pnlRoot IsNot Nothing Then
                                                  pnlRoot.PerformLayout()
                                              End If
                                              PerformLayout()
                                          Catch ex As Exception
                                              ' Ignore restore-layout refresh errors during startup transitions
                                          End Try
                                      End Sub))
    End Sub

    ''' <summary>Applies the main panel layout for call history and recent calls.</summary>
    Private Sub ApplyMainPanelLayout()
        ' Docks the left panel and pins it to the captured default width whenever one is known.
        If pnlLeft IsNot Nothing Then
            EnsureLeftPanelDefaultWidth()
            pnlLeft.Dock = DockStyle.Left
            If _leftPanelDefaultWidth > 0 Then
                pnlLeft.Width = _leftPanelDefaultWidth
            End If
        End If

    End Sub

    ''' <summary>Expands the window and shows the record panel.</summary>
    Private Sub ShowRightPanel()
        Try
            ' No-op when either panel is missing or the right panel is already visible.
            If pnlRight Is Nothing OrElse pnlLeft Is Nothing Then Return
            If pnlRight.Visible Then Return

            EnsureLeftPanelDefaultWidth()

            _suppressSizeTracking = True
            Try
                ' Free mode only docks here; the width is chosen after the panel is visible and
                ' the constraints are updated.
                If _freeWindowModeEnabled Then
                    pnlLeft.Dock = DockStyle.Left
                    If _leftPanelDefaultWidth > 0 Then
                        pnlLeft.Width = _leftPanelDefaultWidth
                    End If
                Else
                    ' Fixed mode: e.g. left 280, frame 16, MinFormWidth 400 and ScalePx(280)
                    ' returning 280 give collapsed 296, minW 576 and fallback 576, so with no
                    ' stored width the window becomes 576.
                    Dim chromeWidth = Width - ClientSize.Width
                    Dim leftPanelWidth = If(pnlLeft IsNot Nothing, pnlLeft.Width, 0)
                    Dim collapsedWidth = leftPanelWidth + chromeWidth
                    Dim minW = Math.Max(AppSettings.MinFormWidth, leftPanelWidth + ScalePx(280) + chromeWidth)
                    Dim fallbackWidth = (If(pnlLeft IsNot Nothing, pnlLeft.Width * 2, ClientSize.Width)) + chromeWidth

                    ' Read persisted expanded width from settings (more reliable than field timing)
                    If _expandedWidth <= 0 Then
                        ' A missing field value is re-read from settings before falling back to
                        ' twice the left panel width.
                        _expandedWidth = SettingsHelper.LoadExpandedWindowWidth()
                    End If

                    ' Always expand to the stored expanded width (or fallback to twice the left panel width)
                    Dim targetWidth = If(_expandedWidth > 0, _expandedWidth, fallbackWidth)
                    Width = Math.Max(Math.Max(targetWidth, minW), collapsedWidth)

                    ' Remembers the width just applied so later expansions reuse it.
                    If _expandedWidth <= 0 Then
                        _expandedWidth = Width
                    End If
                End If

                ' Restore expanded height if dialpad was collapsed
                If _dialpadCollapsed AndAlso _expandedLeftHeight > 0 Then
                    Height = _expandedLeftHeight
                    If _baseMinimumSize <> Size.Empty Then
                        MinimumSize = _baseMinimumSize
                    End If
                End If

                pnlRight.Visible = True
                ApplyMainPanelLayout()
                ' Width is picked from _expandedWidth, then the stored setting, then the saved
                ' window width, never below MinimumSize, which is at least 480 once the panel is
                ' visible.
                If _freeWindowModeEnabled Then
                    UpdateFreeModeMinimumSize()
                    Dim collapsedWidth = GetCollapsedWindowWidth()
                    Dim targetWidth = _expandedWidth

                    ' If field value is stale (equals collapsed width), re-read from settings
                    If targetWidth <= collapsedWidth Then
                        targetWidth = SettingsHelper.LoadExpandedWindowWidth()
                    End If
                    If targetWidth <= collapsedWidth AndAlso _savedWindowSize.Width > 0 Then
                        targetWidth = _savedWindowSize.Width
                    End If

                    targetWidth = Math.Max(MinimumSize.Width, targetWidth)
                    If targetWidth > 0 Then
                        Width = targetWidth
                        _expandedWidth = targetWidth
                    End If
                End If
            Finally
                _suppressSizeTracking = False
            End Try

            If mnuCloseView IsNot Nothing Then mnuCloseView.Visible = True

            ' Called after the resize so the tag panel follows the new window width.
            If _callTagPanel IsNot Nothing AndAlso _callTagPanel.Visible Then
                ShowCallTagPanel()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Hides the record panel and collapses the window.</summary>
    Private Sub HideRightPanel(Optional rememberExpandedWidth As Boolean = True)
        Try
            If pnlRight Is Nothing OrElse pnlLeft Is Nothing Then Return
            If Not pnlRight.Visible Then Return

            EnsureLeftPanelDefaultWidth()

            ' Only a width wider than the collapsed width is remembered, so collapsing never
            ' overwrites the expanded width with the narrow one; it is saved immediately.
            If rememberExpandedWidth Then
                Dim collapsedWidth = GetCollapsedWindowWidth()
                If Width > collapsedWidth Then
                    _expandedWidth = Width
                    SettingsHelper.SaveExpandedWindowWidth(_expandedWidth)
                End If
            End If

            _suppressSizeTracking = True
            Try
                pnlRight.Visible = False
                If mnuCloseView IsNot Nothing Then mnuCloseView.Visible = False

                ' Free mode applies the layout and constraints first; UpdateFreeModeMinimumSize
                ' already snaps the width, and the assignment repeats it. Both branches end at the
                ' collapsed width.
                If _freeWindowModeEnabled Then
                    ApplyMainPanelLayout()
                    UpdateFreeModeMinimumSize()
                    Width = GetCollapsedWindowWidth()
                Else
                    Width = GetCollapsedWindowWidth()
                End If
            Finally
                _suppressSizeTracking = False
            End Try

            If _callTagPanel IsNot Nothing AndAlso _callTagPanel.Visible Then
                ShowCallTagPanel()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Hides the panel with its width remembered, then refreshes the navigation selection.
    ''' </summary>
    Private Sub OnCloseViewClick(sender As Object, e As EventArgs) Handles mnuCloseView.Click
        HideRightPanel()
        UpdateNavSelection()
    End Sub

#End Region

End Class
