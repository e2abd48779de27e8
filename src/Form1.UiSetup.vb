' Builds and wires the main form's chrome at startup: SVG icons for the navigation and call
' buttons, the File menu additions, copy-to-clipboard context menus, the logo placement and
' call-log scrollbar colours. InitializeUi is the single entry point and fixes the order of the
' setup steps. The shared icon map and the scaled icon size are filled by InitSvgIcons and then
' read by SetNavButtonIcon whenever the selection changes. Version parsing and comparison support
' the update flow. That flow shows a prompt, then a progress dialog the caller drives, and finally
' starts the downloaded installer.
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Text.Json
Imports SIPSorcery.Net
Imports SIPSorcery.SIP.App
Imports System.IO

Partial Public Class Form1
    Inherits Form

    Private _mnuFreeWindowMode As ToolStripMenuItem
    Private _mnuAlwaysOnTop As ToolStripMenuItem
    ''' <summary>
    ''' Maps each navigation button to a two-element array: index 0 is the default icon resource,
    ''' index 1 the selected one. It is built once in InitSvgIcons and read by SetNavButtonIcon.
    ''' </summary>
    Private _navIconMap As Dictionary(Of Button, String())
    Private Const ResNavCallsDefault As String = "OmniPhone.nav_calls_default.svg"
    Private Const ResNavCallsSelected As String = "OmniPhone.nav_calls_selected.svg"
    Private Const ResNavOutboundDefault As String = "OmniPhone.nav_obzvon_default.svg"
    Private Const ResNavOutboundSelected As String = "OmniPhone.nav_obzvon_selected.svg"
    Private Const ResNavContactsDefault As String = "OmniPhone.nav_contacts_default.svg"
    Private Const ResNavContactsSelected As String = "OmniPhone.nav_contacts_selected.svg"
    Private Const ResNavHistoryDefault As String = "OmniPhone.nav_history_default.svg"
    Private Const ResNavHistorySelected As String = "OmniPhone.nav_history_selected.svg"
    Private Const ResNavMessagesDefault As String = "OmniPhone.nav_messages_default.svg"
    Private Const ResNavMessagesSelected As String = "OmniPhone.nav_messages_selected.svg"
    Private Const ResNavStatsDefault As String = "OmniPhone.nav_stats_default.svg"
    Private Const ResNavStatsSelected As String = "OmniPhone.nav_stats_selected.svg"
    Private Const ResCallWhite As String = "OmniPhone.call_white.svg"
    Private Const ResConferenceWhite As String = "OmniPhone.conference_white.svg"
    Private Const ContactsIconSpacing As Integer = 10 ' Дополнительный отступ между иконкой и текстом

    Private _historyListView As ListView

    ''' <summary>
    ''' Scales a 96-DPI pixel size to the form's current DPI through a late-bound DeviceDpi read.
    ''' For example, 22 at 144 DPI gives 33. CInt uses banker's rounding, so 26 at 120 DPI gives
    ''' 32.5, which rounds to 32. If the property read fails, the unscaled value is returned.
    ''' </summary>
    Private Function ScalePx(basePx As Integer) As Integer
        Try
            Return CInt(basePx * (CObj(Me).DeviceDpi / 96.0F))
        Catch
            Return basePx
        End Try
    End Function

    ' ---- НАСТРОЙКА И ИНИЦИАЛИЗАЦИЯ SVG ИКОНОК ----
    Private Sub InitSvgIcons()
        Try
            ' SetNavButtonIcon does nothing while this size is zero or negative, so this sub must
            ' run before any navigation selection is drawn.
            _navIconSizePx = ScalePx(22)
            Dim callIconSizePx = ScalePx(26)

            ' The map is created only on the first call. A repeat call leaves the existing entries
            ' as they are.
            If _navIconMap Is Nothing Then
                _navIconMap = New Dictionary(Of Button, String())() From {
                    {btnNavPhone, New String() {ResNavCallsDefault, ResNavCallsSelected}},
                    {btnNavContacts, New String() {ResNavContactsDefault, ResNavContactsSelected}},
                    {btnNavHistory, New String() {ResNavHistoryDefault, ResNavHistorySelected}},
                    {btnNavMessages, New String() {ResNavMessagesDefault, ResNavMessagesSelected}},
                    {btnNavStats, New String() {ResNavStatsDefault, ResNavStatsSelected}}
                }
                If btnNavOutbound IsNot Nothing Then
                    _navIconMap(btnNavOutbound) = New String() {ResNavOutboundDefault, ResNavOutboundSelected}
                End If
            End If
            ' Inserting at index 1 puts the outbound button right after the phone button.
            ' ConfigureIconButton does not depend on this order.
            Dim navButtons As New List(Of Button) From {btnNavPhone, btnNavContacts, btnNavHistory, btnNavMessages, btnNavStats}
            If btnNavOutbound IsNot Nothing Then
                navButtons.Insert(1, btnNavOutbound)
            End If

            For Each btn In navButtons
                ConfigureIconButton(btn)
            Next

            ' БОЛЬШАЯ иконка кнопки "Позвонить"
            Dim callIcon = SvgIconCache.TryGet(ResCallWhite, callIconSizePx)
            ' When the icon resource is missing, the button keeps its text label instead of going
            ' blank.
            If callIcon IsNot Nothing Then
                btnCall.Text = ""
                btnCall.Image = callIcon
                btnCall.ImageAlign = ContentAlignment.MiddleCenter
                ' Overlay lets the image sit centred on the button even if text is set later,
                ' rather than pushing the text aside.
                btnCall.TextImageRelation = TextImageRelation.Overlay ' ← ВАЖНО
            End If


            ' Иконка конференции
            Dim confIconSizePx = ScalePx(16)
            ' Because the whole sub shares one Try, an exception in any earlier step skips this
            ' icon too, silently.
            ApplyConferenceIcon(btnConference, confIconSizePx)

        Catch
            ' тихо
        End Try
    End Sub

    ''' <summary>
    ''' Puts the conference icon left of the caption while the caption stays centred. It does
    ''' nothing when the button is absent or the icon cannot be loaded.
    ''' </summary>
    Private Sub ApplyConferenceIcon(target As Button, sizePx As Integer)
        If target Is Nothing Then Return
        Dim confIcon = SvgIconCache.TryGet(ResConferenceWhite, sizePx)
        If confIcon IsNot Nothing Then
            target.Image = confIcon
            target.ImageAlign = ContentAlignment.MiddleLeft
            target.TextImageRelation = TextImageRelation.ImageBeforeText
            target.TextAlign = ContentAlignment.MiddleCenter
        End If
    End Sub


    ''' <summary>
    ''' Only clears the text and sets the layout; the image itself is assigned later by
    ''' SetNavButtonIcon.
    ''' </summary>
    Private Sub ConfigureIconButton(b As Button)
        If b Is Nothing Then Return
        b.Text = ""
        b.ImageAlign = ContentAlignment.MiddleCenter
        b.TextAlign = ContentAlignment.MiddleCenter
        b.TextImageRelation = TextImageRelation.Overlay
    End Sub

    ''' <summary>
    ''' Swaps a navigation button's image between its default and selected resource. Buttons missing
    ''' from the map, or mapped to arrays shorter than two, are left untouched, and so is a button
    ''' whose icon fails to load, which keeps its previous image.
    ''' </summary>
    Private Sub SetNavButtonIcon(b As Button, isSelected As Boolean)
        Try
            If b Is Nothing OrElse _navIconMap Is Nothing OrElse _navIconSizePx <= 0 Then Return
            Dim iconNames As String() = Nothing
            If Not _navIconMap.TryGetValue(b, iconNames) Then Return
            If iconNames Is Nothing OrElse iconNames.Length < 2 Then Return
            Dim iconName = If(isSelected, iconNames(1), iconNames(0))
            Dim newIcon = SvgIconCache.TryGet(iconName, _navIconSizePx)
            If newIcon IsNot Nothing Then b.Image = newIcon
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Clips the button to an ellipse that fills its current bounds, so it must be called after the
    ''' button has its final size; a later resize keeps the old shape.
    ''' </summary>
    Private Sub MakeCircularButton(btn As Button)
        Try
            Dim gp As New System.Drawing.Drawing2D.GraphicsPath()
            gp.AddEllipse(0, 0, btn.Width, btn.Height)
            Dim oldRegion = btn.Region
            btn.Region = New Region(gp)
            ' The previous region is disposed only after the new one is assigned, so the button
            ' never holds a disposed region.
            oldRegion?.Dispose()
            gp.Dispose()
        Catch
            ' тихо, если что-то пошло не так
        End Try
    End Sub

    ''' <summary>
    ''' The grid's scroll bars are child controls of the DataGridView, which is why they can be
    ''' found through its Controls collection and restyled directly.
    ''' </summary>
    Private Sub StyleCallLogScrollbars()
        Try
            ' Делаем скроллбары строго в цвет логотипа и белые по фону, чтобы не выделялись
            Dim scrollbarColor = AppTheme.BluePrimary
            Dim scrollbarBackColor = Color.White
            For Each vScroll As VScrollBar In dgvCallLog.Controls.OfType(Of VScrollBar)()
                vScroll.BackColor = scrollbarBackColor
                vScroll.ForeColor = scrollbarColor
                vScroll.Margin = New Padding(0)
                ' The 12 px thickness is fixed and is not passed through ScalePx.
                vScroll.Width = 12
            Next

            For Each hScroll As HScrollBar In dgvCallLog.Controls.OfType(Of HScrollBar)()
                hScroll.BackColor = scrollbarBackColor
                hScroll.ForeColor = scrollbarColor
                hScroll.Margin = New Padding(0)
                hScroll.Height = 12
            Next
        Catch
            ' Тихо игнорируем, если что-то пошло не так
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every layout pass of the grid, so the scrollbar styling is applied again each time
    ''' the grid lays itself out.
    ''' </summary>
    Private Sub dgvCallLog_Layout(sender As Object, e As LayoutEventArgs) Handles dgvCallLog.Layout
        StyleCallLogScrollbars()
    End Sub

    Private Sub InitializeUi()
        ' Logo and outbound-button setup are isolated so a failure there does not stop the rest of
        ' initialization. The steps after this block are not wrapped, and an exception in them
        ' propagates to the caller.
        Try
            EnsureOutboundNavButton()
            InitializeLogo()
            pbLogo.SendToBack()
        Catch
        End Try
        ApplyModernTheme()
        InitializeMainScreen()
        StyleCallLogScrollbars()
        ' The view is selected before the right panel is hidden and the navigation highlight is
        ' updated, so both reflect the Calls view.
        SelectView(MainView.Calls)
        HideRightPanel(False) ' Скрываем правый блок при запуске
        UpdateNavSelection() ' Выделяем Звонки
        InitializeChatNavBadge() ' Инициализируем единый бейдж на иконке Сообщения
        InitializeContactsView()
        InitializeHistoryView()
        InitializeStatsBars()
        RefreshStatsView()
        UpdateRegistrationStatus() ' Инициализируем статус регистрации
        Try
            lblRegStatus.Cursor = Cursors.Hand
            pnlOnlineDot.Cursor = Cursors.Hand
        Catch
        End Try
        InitializeCallTagPanel()
        ' Runs after InitializeHistoryView and InitializeContactsView, because it attaches menus
        ' to their lists and only attaches the history menu if _historyListView is already set.
        InitializeClipboardFeatures() ' Инициализируем копирование
        ' Runs last, so the menu additions land in a File menu that already exists.
        InitializeMenu()
    End Sub

    Private Sub InitializeMenu()
        Try
            ' Вкладка настройки окон
            Dim windowMenu As New ToolStripMenuItem("Настройка окон")
            Dim miIntegration As New ToolStripMenuItem("Интеграция")
            Dim miNotifications As New ToolStripMenuItem("Уведомления")
            _mnuFreeWindowMode = New ToolStripMenuItem("Свободный режим")
            windowMenu.ForeColor = Color.White
            miIntegration.ForeColor = Color.White
            miNotifications.ForeColor = Color.White
            _mnuFreeWindowMode.ForeColor = Color.White

            ' Checked is assigned before the CheckedChanged handler is attached, so restoring the
            ' saved state does not fire OnFreeWindowModeChanged; the same order is used for the
            ' always-on-top item.
            _mnuFreeWindowMode.CheckOnClick = True
            _mnuFreeWindowMode.Checked = _freeWindowModeEnabled
            AddHandler _mnuFreeWindowMode.CheckedChanged, AddressOf OnFreeWindowModeChanged
            windowMenu.DropDownItems.Add(_mnuFreeWindowMode)

            _mnuAlwaysOnTop = New ToolStripMenuItem("Закрепить")
            _mnuAlwaysOnTop.ForeColor = Color.White
            _mnuAlwaysOnTop.CheckOnClick = True
            _mnuAlwaysOnTop.Checked = _alwaysOnTopEnabled
            AddHandler _mnuAlwaysOnTop.CheckedChanged, AddressOf OnAlwaysOnTopChanged
            windowMenu.DropDownItems.Add(_mnuAlwaysOnTop)

            AddHandler miIntegration.Click, Sub(s, e) Me.ShowIntegrationForm()
            AddHandler miNotifications.Click, Sub(s, e) Me.ShowNotificationForm()

            ' The three new items go directly after the Settings entry in order. If Settings is at
            ' index 2, they land at 3, 4 and 5. If Settings is not in the File menu, they are
            ' appended at the end.
            Dim settingsIndex = mnuFile.DropDownItems.IndexOf(mnuSettings)
            If settingsIndex >= 0 Then
                Dim insertIndex = settingsIndex + 1
                mnuFile.DropDownItems.Insert(insertIndex, windowMenu)
                insertIndex += 1
                mnuFile.DropDownItems.Insert(insertIndex, miIntegration)
                insertIndex += 1
                mnuFile.DropDownItems.Insert(insertIndex, miNotifications)
            Else
                mnuFile.DropDownItems.Add(windowMenu)
                mnuFile.DropDownItems.Add(miIntegration)
                mnuFile.DropDownItems.Add(miNotifications)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub InitializeClipboardFeatures()
        Try
            ' 1. Поле набора номера: Копировать
            Dim txtContextMenu As New ContextMenuStrip()
            Dim miCopy As New ToolStripMenuItem("Копировать")
            AddHandler miCopy.Click, Sub(s, e)
                                         ' The empty-text check matters because Clipboard.SetText
                                         ' throws on an empty or null string.
                                         If Not String.IsNullOrEmpty(txtNumber.Text) Then
                                             Clipboard.SetText(txtNumber.Text)
                                         End If
                                     End Sub
            txtContextMenu.Items.Add(miCopy)
            ' Assigning a new ContextMenuStrip replaces the text box's built-in Copy/Paste menu
            ' with this single item.
            txtNumber.ContextMenuStrip = txtContextMenu

            ' 2. История звонков: Копировать номер
            ' Мы добавляем обработчик MouseClick или ContextMenuStrip динамически при создании ListView в InitializeHistoryView
            ' Но так как ListView объявлен глобально (_historyListView), мы можем найти его здесь, если он уже создан,
            ' или лучше подписаться на событие, если он будет создан.
            ' Для простоты здесь попробуем привязать к существующему, если есть
            If _historyListView IsNot Nothing Then
                Dim historyMenu As New ContextMenuStrip()
                Dim miCopyHist As New ToolStripMenuItem("Копировать номер")
                AddHandler miCopyHist.Click, Sub(s, e)
                                                 CopyHistoryNumber()
                                             End Sub
                historyMenu.Items.Add(miCopyHist)
                _historyListView.ContextMenuStrip = historyMenu
            End If

            ' 3. Контакты: Копировать номер (в списке контактов)
            Dim contactsMenu As New ContextMenuStrip()
            Dim miCopyContact As New ToolStripMenuItem("Копировать номер")
            AddHandler miCopyContact.Click, Sub(s, e)
                                                CopyContactNumber()
                                            End Sub
            contactsMenu.Items.Add(miCopyContact)
            lstContacts.ContextMenuStrip = contactsMenu
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the number of the first selected history row. It works only when the row's Tag holds
    ''' a CallLogEntry with a non-empty Number. Clipboard failures are swallowed.
    ''' </summary>
    Private Sub CopyHistoryNumber()
        Try
            If _historyListView IsNot Nothing AndAlso _historyListView.SelectedItems.Count > 0 Then
                Dim entry = TryCast(_historyListView.SelectedItems(0).Tag, Services.CallLogEntry)
                If entry IsNot Nothing AndAlso Not String.IsNullOrEmpty(entry.Number) Then
                    Clipboard.SetText(entry.Number)
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies one number from the first selected contact, whose Tag must be a PhonebookContact.
    ''' Whitespace-only fields count as empty, so a contact with a blank mobile and a filled work
    ''' number copies the work number. When all three are blank, nothing is copied.
    ''' </summary>
    Private Sub CopyContactNumber()
        Try
            If lstContacts.SelectedItems.Count > 0 Then
                Dim contact = TryCast(lstContacts.SelectedItems(0).Tag, PhonebookContact)
                If contact IsNot Nothing Then
                    ' Ищем первый заполненный номер: Мобильный -> Рабочий -> Внутренний
                    Dim numToCopy As String = ""
                    If Not String.IsNullOrWhiteSpace(contact.Mobile) Then
                        numToCopy = contact.Mobile
                    ElseIf Not String.IsNullOrWhiteSpace(contact.Work) Then
                        numToCopy = contact.Work
                    ElseIf Not String.IsNullOrWhiteSpace(contact.Internal) Then
                        numToCopy = contact.Internal
                    End If

                    If Not String.IsNullOrEmpty(numToCopy) Then
                        Clipboard.SetText(numToCopy)
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub InitializeLogo()
        Try
            If pbLogo Is Nothing OrElse pnlLeftHeader Is Nothing Then Return
            ' Reparenting makes the logo's position and anchor relative to the left header rather
            ' than the form.
            pbLogo.Parent = pnlLeftHeader
            pbLogo.Size = New Size(96, 48)
            ' Places the logo 16 px from the header's right edge and 10 px from its top. The right
            ' anchor keeps it there when the header resizes.
            pbLogo.Location = New Point(pnlLeftHeader.Width - pbLogo.Width - 16, 10)
            pbLogo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            pbLogo.Visible = True
        Catch
        End Try
    End Sub

    Private Function GetCurrentAppVersion() As String
        Try
            Dim ver = Reflection.Assembly.GetExecutingAssembly().GetName().Version
            If ver Is Nothing Then Return "0.0.0"
            Return $"{ver.Major}.{ver.Minor}.{ver.Build}"
        Catch
            Return "0.0.0"
        End Try
    End Function

    ''' <summary>
    ''' Turns a version string into its numeric components. For example, "v1.10.3-beta" is trimmed
    ''' and loses its leading v, giving "1.10.3-beta", whose tokens "1", "10" and "3-beta" yield [1,
    ''' 10, 3]. A token without leading digits, or one too large for Integer (TryParse then leaves
    ''' 0), contributes 0. Null or blank input yields [0].
    ''' </summary>
    Private Function ParseVersionParts(versionValue As String) As List(Of Integer)
        Dim parts As New List(Of Integer)()
        Try
            ' TrimStart removes every leading v or V, not just one.
            Dim cleaned = (If(versionValue, "")).Trim().TrimStart("v"c, "V"c)
            If String.IsNullOrWhiteSpace(cleaned) Then
                parts.Add(0)
                Return parts
            End If

            Dim tokens = cleaned.Split("."c)
            For Each token In tokens
                Dim numericPrefix = System.Text.RegularExpressions.Regex.Match(token, "^\d+").Value
                Dim value As Integer = 0
                If Not String.IsNullOrWhiteSpace(numericPrefix) Then Integer.TryParse(numericPrefix, value)
                parts.Add(value)
            Next
        Catch
            parts.Clear()
            parts.Add(0)
        End Try
        Return parts
    End Function

    ''' <summary>
    ''' Compares versions numerically, component by component, treating missing trailing parts as 0.
    ''' So "1.10" beats "1.9", while "1.2" against "1.2.0" is equal and returns False. Only a
    ''' strictly higher latest version returns True.
    ''' </summary>
    Private Function IsVersionNewer(latestVersion As String, currentVersion As String) As Boolean
        Dim latestParts = ParseVersionParts(latestVersion)
        Dim currentParts = ParseVersionParts(currentVersion)
        Dim maxLen = Math.Max(latestParts.Count, currentParts.Count)

        For i = 0 To maxLen - 1
            Dim l = If(i < latestParts.Count, latestParts(i), 0)
            Dim c = If(i < currentParts.Count, currentParts(i), 0)
            If l > c Then Return True
            If l < c Then Return False
        Next

        Return False
    End Function

    ''' <summary>
    ''' Shows the running version in the About item, plus the available version when an update has
    ''' been flagged. Both values come from fields set outside this file.
    ''' </summary>
    Private Sub ApplyUpdateMenuState()
        If mnuAbout Is Nothing Then Return
        Dim currentVersion = GetCurrentAppVersion()
        If _updateAvailable Then
            mnuAbout.Text = $"About • v{currentVersion} (доступна v{_updateLatestVersion})"
        Else
            mnuAbout.Text = $"About • v{currentVersion}"
        End If
    End Sub

    ''' <summary>
    ''' The release notes block, with a blank separator line and heading, is added only when the
    ''' notes are non-blank. Otherwise the text is just the two version lines.
    ''' </summary>
    Private Function BuildUpdateDetailsText(currentVersion As String) As String
        Dim lines As New List(Of String)
        lines.Add($"Текущая версия: v{currentVersion}")
        lines.Add($"Доступная версия: v{_updateLatestVersion}")
        If Not String.IsNullOrWhiteSpace(_updateReleaseNotes) Then
            lines.Add("")
            lines.Add("Изменения:")
            lines.Add(_updateReleaseNotes)
        End If
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Returns True only when the dialog closes with OK, which happens through the update button or
    ''' the Enter key. The Later button, Esc or closing the window all return False. The Using block
    ''' disposes the dialog when it returns.
    ''' </summary>
    Private Function ShowUpdatePromptDialog(currentVersion As String) As Boolean
        Using dlg As New Form()
            Dim lblTitle As Label
            Dim txtDetails As TextBox
            Dim pnlButtons As Panel
            Dim btnLater As Button
            Dim btnUpdateNow As Button

            dlg.Text = "Обновление OmniPhone"
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.MaximizeBox = False
            dlg.MinimizeBox = False
            dlg.ShowInTaskbar = False
            dlg.ClientSize = New Size(560, 360)
            dlg.BackColor = Color.White

            lblTitle = New Label() With {
                .AutoSize = False,
                .Dock = DockStyle.Top,
                .Height = 56,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Padding = New Padding(16, 12, 16, 0),
                .Font = New Font("Segoe UI", 11, FontStyle.Bold),
                .ForeColor = AppTheme.BluePrimary,
                .Text = "Доступна новая версия OmniPhone"
            }

            txtDetails = New TextBox() With {
                .Multiline = True,
                .ReadOnly = True,
                .ScrollBars = ScrollBars.Vertical,
                .BorderStyle = BorderStyle.FixedSingle,
                .BackColor = Color.White,
                .Font = New Font("Segoe UI", 9, FontStyle.Regular),
                .Dock = DockStyle.Fill
            }
            txtDetails.Text = BuildUpdateDetailsText(currentVersion)

            pnlButtons = New Panel() With {
                .Dock = DockStyle.Bottom,
                .Height = 62,
                .Padding = New Padding(12, 12, 12, 12),
                .BackColor = Color.White
            }

            btnLater = New Button() With {
                .Text = "Позже",
                .Width = 130,
                .Height = 34,
                .DialogResult = DialogResult.Cancel,
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            }
            ' This first position uses the panel's width before docking. The SizeChanged handler
            ' below moves the button once the docked panel takes its real width.
            btnLater.Location = New Point(pnlButtons.Width - btnLater.Width - 8, 14)
            AddHandler pnlButtons.SizeChanged, Sub(s, e) btnLater.Location = New Point(pnlButtons.Width - btnLater.Width - 8, 14)

            btnUpdateNow = New Button() With {
                .Text = "Скачать и обновить",
                .Width = 190,
                .Height = 34,
                .DialogResult = DialogResult.OK,
                .BackColor = AppTheme.BluePrimary,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            }
            btnUpdateNow.FlatAppearance.BorderSize = 0
            ' This handler is attached after the Later button's handler, so by the time it runs
            ' btnLater.Left is already updated. With a 560 px panel, Later lands at x 422 and this
            ' button at 422 - 190 - 10 = 222. Until the first SizeChanged, this button has no
            ' explicit position.
            AddHandler pnlButtons.SizeChanged, Sub(s, e) btnUpdateNow.Location = New Point(btnLater.Left - btnUpdateNow.Width - 10, 14)

            pnlButtons.Controls.Add(btnUpdateNow)
            pnlButtons.Controls.Add(btnLater)
            ' The fill text box is added first so the title and button panel, added later, claim
            ' the top and bottom edges before it fills what remains.
            dlg.Controls.Add(txtDetails)
            dlg.Controls.Add(pnlButtons)
            dlg.Controls.Add(lblTitle)
            dlg.AcceptButton = btnUpdateNow
            dlg.CancelButton = btnLater

            Return ShowDialogSafe(dlg) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Builds, but does not show, a dialog with no control box and an indeterminate marquee bar.
    ''' The caller gets the form, label and bar to update, and is responsible for showing, closing
    ''' and disposing the form.
    ''' </summary>
    Private Function CreateUpdateProgressDialog() As (Form As Form, StatusLabel As Label, ProgressBar As ProgressBar)
        Dim dlg As New Form() With {
            .Text = "Обновление OmniPhone",
            .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .ControlBox = False,
            .ShowInTaskbar = False,
            .ClientSize = New Size(480, 130),
            .BackColor = Color.White
        }

        Dim statusLabel As New Label() With {
            .AutoSize = False,
            .Dock = DockStyle.Top,
            .Height = 64,
            .Padding = New Padding(16, 16, 16, 8),
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .ForeColor = AppTheme.BluePrimary,
            .Text = "Загрузка обновления..."
        }

        Dim pbDownload As New ProgressBar() With {
            .Dock = DockStyle.Top,
            .Height = 18,
            .Margin = New Padding(16, 0, 16, 0),
            .Style = ProgressBarStyle.Marquee,
            .MarqueeAnimationSpeed = 24
        }

        Dim panel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(16, 0, 16, 16)
        }
        panel.Controls.Add(pbDownload)

        ' panel is added before statusLabel, so the label docks to the top first and the panel fills
        ' the space below it.
        dlg.Controls.Add(panel)
        dlg.Controls.Add(statusLabel)

        Return (dlg, statusLabel, pbDownload)
    End Function

    ''' <summary>
    ''' Starts the installer through the shell with its own folder as the working directory and
    ''' returns without waiting for it. False means the path was blank, the file did not exist or
    ''' the process could not be started.
    ''' </summary>
    Private Function LaunchInstaller(installerPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(installerPath) OrElse Not File.Exists(installerPath) Then
                Return False
            End If

            Dim psi As New ProcessStartInfo() With {
                .FileName = installerPath,
                .UseShellExecute = True,
                .WorkingDirectory = Path.GetDirectoryName(installerPath)
            }
            Process.Start(psi)
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
