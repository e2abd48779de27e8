' Builds and runs the call-tagging interface: a panel of tag buttons that walks a parent/child tag
' tree, shown in a separate tool window placed beside the main form. Selecting a tag goes through
' a fixed sequence. InitializeCallTagPanel builds the controls, and ResetCallTaggingForNewCall
' clears the per-call state and draws the root tags. CallTagButton_Click either goes down a level
' or selects a leaf, and selecting a leaf enables Save. The same file records the latest Hangup
' AMI event for this SIP endpoint under _taggingLock, locks the dialling controls while tagging is
' locked, and applies the theme colours.
Imports System.Windows
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Linq
Imports System.Text.Json
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Media
Imports System.Net.Http
Imports System.Net.Security
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports Microsoft.Extensions.Logging
Imports Microsoft.Win32
Imports Svg
Imports NAudio.Wave
Imports SIPSorcery.SIP
Imports SIPSorceryMedia.Abstractions
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' The guard flag makes repeat calls do nothing, so controls and event handlers are created
    ''' only once. The panel starts hidden and becomes visible only through ShowCallTagPopup, which
    ''' moves it into the popup host.
    ''' </summary>
    Private Sub InitializeCallTagPanel()
        If _callTagPanelInitialized Then
            Return
        End If
        _callTagPanelInitialized = True

        _callTagPanel = New Panel With {
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Visible = False
        }
        _callTagTitle = New Label With {
            .AutoSize = True,
            .Text = "Тема звонка",
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = AppTheme.BluePrimary,
            .Margin = New Padding(0, 0, 0, 4)
        }
        _callTagHint = New Label With {
            .AutoSize = True,
            .Text = "Можно выбрать тему во время разговора.",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, 0, 0, 8)
        }
        _callTagList = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0, 4, 0, 4)
        }
        ' The list is docked to fill the stretching row of mainTable, so its size follows the host
        ' window, and this handler receives those size changes.
        AddHandler _callTagList.SizeChanged, AddressOf CallTagList_SizeChanged
        _callTagSelectionLabel = New Label With {
            .AutoSize = True,
            .Text = "",
            .Font = New Font("Segoe UI", 9, FontStyle.Italic),
            .ForeColor = Color.Gray,
            .Margin = New Padding(0, 6, 0, 0)
        }
        _callTagCommentLabel = New Label With {
            .AutoSize = True,
            .Text = "Комментарий (необязательно)",
            .Font = New Font("Segoe UI", 9),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, 8, 0, 2)
        }
        ' MaxLength caps the optional comment at 200 characters as the user types.
        _callTagCommentText = New TextBox With {
            .MaxLength = 200,
            .BorderStyle = BorderStyle.FixedSingle,
            .Dock = DockStyle.Top
        }

        Dim commentTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 1
        }
        commentTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        commentTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        commentTable.Controls.Add(_callTagCommentLabel, 0, 0)
        commentTable.Controls.Add(_callTagCommentText, 0, 1)

        ' The Back button stays hidden until RenderCallTagButtons finds a non-empty navigation
        ' stack, which means the user is below the root level.
        _callTagBackButton = New Button With {
            .Text = "Назад",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Gainsboro,
            .Visible = False
        }
        _callTagBackButton.FlatAppearance.BorderSize = 0

        ' Save starts disabled. Only SelectCallTagLeaf enables it, and every render and reset
        ' disables it again, so it can be clicked only while a leaf tag is chosen.
        _callTagSaveButton = New Button With {
            .Text = "Сохранить",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AppTheme.BluePrimary,
            .ForeColor = Color.White,
            .Enabled = False
        }
        _callTagSaveButton.FlatAppearance.BorderSize = 0
        AddHandler _callTagBackButton.Click, AddressOf CallTagBack_Click
        AddHandler _callTagSaveButton.Click, AddressOf CallTagSave_Click

        ' Back sits in the left AutoSize column and the actions flow fills the 100% column. The
        ' RightToLeft flow pushes Save to the right edge.
        Dim navTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        navTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        navTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim navActions As New FlowLayoutPanel With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Dock = DockStyle.Fill
        }
        navActions.Controls.Add(_callTagSaveButton)
        navTable.Controls.Add(_callTagBackButton, 0, 0)
        navTable.Controls.Add(navActions, 1, 0)

        ' Only row 2, the tag list, uses a percentage size, so it takes all the height left over
        ' after the title, hint, selection label, comment block and navigation row.
        Dim mainTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 6,
            .ColumnCount = 1,
            .Padding = New Padding(12)
        }
        mainTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainTable.Controls.Add(_callTagTitle, 0, 0)
        mainTable.Controls.Add(_callTagHint, 0, 1)
        mainTable.Controls.Add(_callTagList, 0, 2)
        mainTable.Controls.Add(_callTagSelectionLabel, 0, 3)
        mainTable.Controls.Add(commentTable, 0, 4)
        mainTable.Controls.Add(navTable, 0, 5)

        _callTagPanel.Controls.Add(mainTable)

        ' The popup is a separate top-level window, so it does not move with the owner by itself.
        ' These owner events are the hooks for keeping it placed next to the form.
        AddHandler Me.LocationChanged, AddressOf CallTagOwner_LocationChanged
        AddHandler Me.SizeChanged, AddressOf CallTagOwner_SizeChanged
    End Sub

    ''' <summary>
    ''' Applies only while the panel is a child of pnlViewCalls. After ShowCallTagPopup moves the
    ''' panel into the host, it is docked Fill and this returns early. Example: client area 500x600
    ''' with pnlCallControls 90 high gives bottomMargin 110, width 460 and height 600-120-110=370.
    ''' The floors of 240 and 200 stop the panel collapsing on small views.
    ''' </summary>
    Private Sub LayoutCallTagPanel()
        If _callTagPanel Is Nothing OrElse pnlViewCalls Is Nothing Then
            Return
        End If
        If _callTagPanel.Parent IsNot pnlViewCalls Then
            Return
        End If

        Dim edgeMargin As Integer = 20
        Dim topOffset As Integer = 120
        Dim bottomMargin As Integer = If(pnlCallControls IsNot Nothing, pnlCallControls.Height, 90) + 20
        Dim panelWidth As Integer = Math.Max(240, pnlViewCalls.ClientSize.Width - (edgeMargin * 2))
        Dim panelHeight As Integer = Math.Max(200, pnlViewCalls.ClientSize.Height - topOffset - bottomMargin)
        _callTagPanel.Location = New Point(edgeMargin, topOffset)
        _callTagPanel.Size = New Size(panelWidth, panelHeight)
    End Sub

    ''' <summary>
    ''' Showing always goes through the popup window. The Nothing check keeps this a no-op until
    ''' InitializeCallTagPanel has run.
    ''' </summary>
    Private Sub ShowCallTagPanel()
        If _callTagPanel Is Nothing Then
            Return
        End If
        ShowCallTagPopup()
    End Sub

    ''' <summary>
    ''' The panel stays parented to the popup host, so showing it again only needs to make both
    ''' visible.
    ''' </summary>
    Private Sub HideCallTagPanel()
        If _callTagPanel Is Nothing Then
            Return
        End If
        _callTagPanel.Visible = False
        HideCallTagPopup()
    End Sub

    ''' <summary>
    ''' The host form is created lazily, and created again if an earlier one was disposed, for
    ''' example when its owner closed.
    ''' </summary>
    Private Sub ShowCallTagPopup()
        If _callTagPopupHost Is Nothing OrElse _callTagPopupHost.IsDisposed Then
            _callTagPopupHost = New Form With {
                .FormBorderStyle = FormBorderStyle.FixedToolWindow,
                .StartPosition = FormStartPosition.Manual,
                .ShowInTaskbar = False,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .Size = New Size(CallTagPopupWidth, CallTagPopupHeight),
                .Text = "Тема звонка"
            }
            AddHandler _callTagPopupHost.FormClosing, AddressOf CallTagPopupHost_FormClosing
        End If

        ' The panel is reparented only once. Docking it Fill lets the host's size decide the
        ' panel's size instead of LayoutCallTagPanel.
        If _callTagPanel.Parent IsNot _callTagPopupHost Then
            _callTagPanel.Parent = _callTagPopupHost
            _callTagPanel.Dock = DockStyle.Fill
        End If

        _callTagPanel.Visible = True
        ' Show(Me) makes this form the owner, which is why FormOwnerClosing is one of the close
        ' reasons the closing handler lets through.
        If Not _callTagPopupHost.Visible Then
            _callTagPopupHost.Show(Me)
        Else
            _callTagPopupHost.BringToFront()
        End If
        ' Placed once shown: PositionCallTagPopup leaves a hidden host where it is.
        PositionCallTagPopup()
    End Sub

    Private Sub HideCallTagPopup()
        If _callTagPopupHost IsNot Nothing AndAlso Not _callTagPopupHost.IsDisposed Then
            _callTagPopupHost.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Closes during app exit, owner close, Application.Exit or Windows shutdown go ahead. Any
    ''' other close, such as the user clicking the window's X, is cancelled so the host can be
    ''' reused. The panel is hidden only when a tag has already been saved for this call and tagging
    ''' is not locked; otherwise clicking X does nothing.
    ''' </summary>
    Private Sub CallTagPopupHost_FormClosing(sender As Object, e As FormClosingEventArgs)
        If _isExiting OrElse e.CloseReason = CloseReason.FormOwnerClosing OrElse e.CloseReason = CloseReason.ApplicationExitCall OrElse e.CloseReason = CloseReason.WindowsShutDown Then
            e.Cancel = False
            Return
        End If

        e.Cancel = True
        If _tagSavedForCall AndAlso Not IsTaggingLocked() Then
            HideCallTagPanel()
        End If
    End Sub

    ''' <summary>
    ''' Places the popup 8px to the right of the form, or flips it to the left side when it would
    ''' pass the working area's right edge, then clamps it to the left edge. Example: working area
    ''' 0..1920, popup width 400, form Right 1600 gives x=1608, and 2008&gt;1920, so x becomes
    ''' Left-408. Vertically it starts 60px below the form's top, is pulled up to fit above the
    ''' bottom, then clamped to the top.
    ''' </summary>
    Private Sub PositionCallTagPopup()
        If _callTagPopupHost Is Nothing OrElse _callTagPopupHost.IsDisposed OrElse Not _callTagPopupHost.Visible Then
            Return
        End If

        Dim workingArea As Rectangle = Screen.FromControl(Me).WorkingArea
        Dim popupWidth As Integer = _callTagPopupHost.Width
        Dim popupHeight As Integer = _callTagPopupHost.Height
        Dim gap As Integer = 8
        Dim x As Integer = Me.Right + gap
        If x + popupWidth > workingArea.Right Then
            x = Me.Left - popupWidth - gap
        End If
        If x < workingArea.Left Then
            x = workingArea.Left + gap
        End If
        Dim y As Integer = Me.Top + 60
        If y + popupHeight > workingArea.Bottom Then
            y = workingArea.Bottom - popupHeight - gap
        End If
        If y < workingArea.Top Then
            y = workingArea.Top + gap
        End If

        _callTagPopupHost.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' Clears every pending and saved-tag field and unlocks tagging, which also re-enables the
    ''' dialling controls through UpdateTaggingLockUi. The navigation stack is cleared before
    ''' rendering so the root level shows with Back hidden.
    ''' </summary>
    Private Sub ResetCallTaggingForNewCall()
        _pendingTagId = 0
        _pendingTagComment = ""
        _pendingTagConfirmed = False
        _tagSavedForCall = False
        _pendingCallUniqueId = ""
        _pendingCallEndedAt = Date.MinValue
        _pendingPause = False
        ApplyTaggingLockState(False)
        _callTagNavStack.Clear()
        _callTagCurrentParentId = Nothing
        _callTagSelected = Nothing
        If _callTagCommentText IsNot Nothing Then
            _callTagCommentText.Text = ""
        End If
        If _callTagSelectionLabel IsNot Nothing Then
            _callTagSelectionLabel.Text = "Выберите тему звонка."
            _callTagSelectionLabel.ForeColor = Color.Gray
        End If
        If _callTagSaveButton IsNot Nothing Then
            _callTagSaveButton.Enabled = False
        End If
        RenderCallTagButtons(Nothing)
    End Sub

    ''' <summary>
    ''' Draws the children of parentId, where Nothing means the root tags, and records that level as
    ''' current. The selection is cleared and Save disabled on each render, so changing level drops
    ''' any leaf already chosen.
    ''' </summary>
    Private Sub RenderCallTagButtons(parentId As Integer?)
        If _callTagList Is Nothing Then
            Return
        End If

        _callTagCurrentParentId = parentId
        _callTagSelected = Nothing
        If _callTagSaveButton IsNot Nothing Then
            _callTagSaveButton.Enabled = False
        End If

        _callTagList.SuspendLayout()
        _callTagList.Controls.Clear()

        ' Nullable.Equals counts two Nothing values as equal, so root tags match a Nothing
        ' parentId. A plain = between nullables would give Nothing instead of True.
        Dim children = _callTags.Where(Function(tagItem) Nullable.Equals(tagItem.ParentId, parentId)).ToList()
        If _callTagBackButton IsNot Nothing Then
            ' Back visibility is set before the empty-level early return, so it is correct on
            ' levels that have no children too.
            _callTagBackButton.Visible = _callTagNavStack.Count > 0
        End If
        ' An empty level shows only a label and skips AdjustCallTagButtonWidths, since there are
        ' no buttons to size.
        If children.Count = 0 Then
            Dim noChildrenLabel As New Label With {
                .AutoSize = True,
                .Text = "Нет подкатегорий",
                .Font = New Font("Segoe UI", 9),
                .ForeColor = Color.Gray,
                .Margin = New Padding(4, 8, 4, 8)
            }
            _callTagList.Controls.Add(noChildrenLabel)
            _callTagList.ResumeLayout()
            Return
        End If

        For Each tagItem In children
            ' The CallTag object is stored in Tag so the click handler can get it back. AutoSize
            ' is off so that AdjustCallTagButtonWidths controls the width.
            Dim btn As New Button With {
                .Text = tagItem.Name,
                .AutoSize = False,
                .Height = 34,
                .Font = New Font("Segoe UI", 9, FontStyle.Regular),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.White,
                .ForeColor = AppTheme.TextDark,
                .Tag = tagItem,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.BorderColor = AppTheme.BorderLight
            btn.FlatAppearance.MouseOverBackColor = AppTheme.HoverLight
            btn.FlatAppearance.MouseDownBackColor = AppTheme.HoverDark
            AddHandler btn.Click, AddressOf CallTagButton_Click
            _callTagList.Controls.Add(btn)
        Next

        _callTagList.ResumeLayout()
        AdjustCallTagButtonWidths()
    End Sub

    ''' <summary>
    ''' A tag with children is a branch: the current level is pushed, possibly Nothing for the root,
    ''' and its children are drawn. Any other tag is selectable. Example: at the root, clicking a
    ''' tag with Id 5 that has children pushes Nothing and draws level 5; Back then pops Nothing and
    ''' draws the roots again.
    ''' </summary>
    Private Sub CallTagButton_Click(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        Dim tagItem = TryCast(btn?.Tag, CallTag)
        If tagItem Is Nothing Then
            Return
        End If

        If TagHasChildren(tagItem.Id) Then
            _callTagNavStack.Push(_callTagCurrentParentId)
            RenderCallTagButtons(tagItem.Id)
            Return
        End If

        SelectCallTagLeaf(tagItem, btn)
    End Sub

    ''' <summary>
    ''' Every button is returned to the normal style before the chosen one is highlighted, so at
    ''' most one button looks selected.
    ''' </summary>
    Private Sub SelectCallTagLeaf(tagItem As CallTag, selectedButton As Button)
        _callTagSelected = tagItem
        If _callTagSaveButton IsNot Nothing Then
            _callTagSaveButton.Enabled = True
        End If
        If _callTagSelectionLabel IsNot Nothing Then
            _callTagSelectionLabel.Text = "Нажмите 'Сохранить' для подтверждения."
            _callTagSelectionLabel.ForeColor = Color.Gray
        End If
        For Each ctrl As Control In _callTagList.Controls
            Dim btn = TryCast(ctrl, Button)
            If btn Is Nothing Then
                Continue For
            End If
            ApplyCallTagButtonStyle(btn, False)
        Next
        If selectedButton IsNot Nothing Then
            ApplyCallTagButtonStyle(selectedButton, True)
        End If
    End Sub

    ''' <summary>
    ''' Scans the whole tag list on each click. A tag is a branch as soon as any tag names it as
    ''' parent.
    ''' </summary>
    Private Function TagHasChildren(tagId As Integer) As Boolean
        Return _callTags.Any(Function(tagItem) tagItem.ParentId.HasValue AndAlso tagItem.ParentId.Value = tagId)
    End Function

    Private Sub ApplyCallTagButtonStyle(btn As Button, isSelected As Boolean)
        If btn Is Nothing Then
            Return
        End If
        If isSelected Then
            btn.BackColor = AppTheme.BluePrimary
            btn.ForeColor = Color.White
            btn.FlatAppearance.BorderColor = AppTheme.BluePrimary
        Else
            btn.BackColor = Color.White
            btn.ForeColor = AppTheme.TextDark
            btn.FlatAppearance.BorderColor = AppTheme.BorderLight
        End If
    End Sub

    ''' <summary>
    ''' Stretches every tag button to the list's client width minus 12, with a floor of 100.
    ''' Example: client width 300 gives buttons 288 wide. Labels are left alone.
    ''' </summary>
    Private Sub AdjustCallTagButtonWidths()
        If _callTagList Is Nothing Then
            Return
        End If
        Dim buttonWidth As Integer = Math.Max(100, _callTagList.ClientSize.Width - 12)
        For Each ctrl As Control In _callTagList.Controls
            Dim btn = TryCast(ctrl, Button)
            If btn Is Nothing Then
                Continue For
            End If
            btn.Width = buttonWidth
        Next
    End Sub

    ''' <summary>
    ''' An empty stack falls back to the root level. Otherwise the popped value is the parent id of
    ''' the level shown before the last descent.
    ''' </summary>
    Private Sub CallTagBack_Click(sender As Object, e As EventArgs)
        If _callTagNavStack.Count = 0 Then
            RenderCallTagButtons(Nothing)
            Return
        End If
        Dim parentId = _callTagNavStack.Pop()
        RenderCallTagButtons(parentId)
    End Sub

    ''' <summary>
    ''' Only inbound, primary call events with a known, non-negative duration prompt for a tag, and
    ''' only while tagging is enabled. A zero duration still qualifies.
    ''' </summary>
    Private Function ShouldPromptForTag(e As OmniPhone.Services.CallEventArgs) As Boolean
        If e Is Nothing Then
            Return False
        End If
        If IsOutboundCallEvent(e) Then
            Return False
        End If
        If Not _taggingEnabled Then
            Return False
        End If
        If e.IsSecondary Then
            Return False
        End If
        If Not e.Duration.HasValue Then
            Return False
        End If
        If e.Duration.Value.TotalSeconds < 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clears only the comment, the selection text and Save. Navigation, the selected tag and
    ''' pending fields are left as they are.
    ''' </summary>
    Private Sub ClearCallTagUi()
        If _callTagCommentText IsNot Nothing Then
            _callTagCommentText.Text = ""
        End If
        If _callTagSelectionLabel IsNot Nothing Then
            _callTagSelectionLabel.Text = ""
            _callTagSelectionLabel.ForeColor = Color.Gray
        End If
        If _callTagSaveButton IsNot Nothing Then
            _callTagSaveButton.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Clears the pending tag data and the selection. Unlike ResetCallTaggingForNewCall, it leaves
    ''' _tagSavedForCall, the lock state, the navigation stack and the UI untouched.
    ''' </summary>
    Private Sub ClearPendingTaggingState()
        _pendingTagId = 0
        _pendingTagComment = ""
        _pendingTagConfirmed = False
        _pendingCallUniqueId = ""
        _pendingCallEndedAt = Date.MinValue
        _pendingPause = False
        _callTagSelected = Nothing
    End Sub

    ''' <summary>
    ''' Tagging counts as locked while either the UI lock flag is set or a tag save is in progress.
    ''' The save flag is read under _savingTagLock, the lock that guards it.
    ''' </summary>
    Private Function IsTaggingLocked() As Boolean
        Dim inProgress As Boolean
        SyncLock _savingTagLock
            inProgress = _savingTagInProgress
        End SyncLock
        Return _taggingUiLocked OrElse inProgress
    End Function

    ''' <summary>
    ''' The flag is set on the calling thread. The control updates run on the UI thread through a
    ''' blocking Invoke, and UpdateCallButtonState runs after the lock UI so it sees the new flag.
    ''' </summary>
    Private Sub ApplyTaggingLockState(isLocked As Boolean)
        _taggingUiLocked = isLocked
        If Me.InvokeRequired Then
            Me.Invoke(Sub()
                          UpdateTaggingLockUi(isLocked)
                          UpdateCallButtonState()
                      End Sub)
            Return
        End If
        UpdateTaggingLockUi(isLocked)
        UpdateCallButtonState()
    End Sub

    ''' <summary>
    ''' Locking disables the call button and every dial-pad key that exists, and makes the number
    ''' box read-only and skipped by Tab.
    ''' </summary>
    Private Sub UpdateTaggingLockUi(isLocked As Boolean)
        Dim userEnabled As Boolean = Not isLocked
        If btnCall IsNot Nothing Then
            btnCall.Enabled = userEnabled
        End If
        If txtNumber IsNot Nothing Then
            txtNumber.ReadOnly = isLocked
            txtNumber.TabStop = userEnabled
        End If
        Dim dialpadButtons As Button() = {btn0, btn1, btn2, btn3, btn4, btn5, btn6, btn7, btn8, btn9, btnStar, btnHash}
        For Each btn In dialpadButtons
            If btn IsNot Nothing Then
                btn.Enabled = userEnabled
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the last hangup unique id only if it was recorded within TaggingMaxHangupAgeSeconds;
    ''' otherwise it returns the literal "unknown". The read uses the same _taggingLock as the
    ''' writer in OnAmiEventReceived.
    ''' </summary>
    Private Function GetRecentHangupId() As String
        SyncLock _taggingLock
            If Not String.IsNullOrWhiteSpace(_lastHangupUniqueId) AndAlso
               (Date.Now - _lastHangupAt).TotalSeconds <= TaggingMaxHangupAgeSeconds Then
                Return _lastHangupUniqueId
            End If
        End SyncLock
        Return "unknown"
    End Function

    ''' <summary>
    ''' Handles only two AMI events: QueueUpdate refreshes the waiting count, and a Hangup on this
    ''' endpoint's channel records its unique id and time. All other events are ignored.
    ''' </summary>
    Private Sub OnAmiEventReceived(sender As Object, e As AmiEventArgs)
        If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.EventName) Then
            Return
        End If
        If String.Equals(e.EventName, "QueueUpdate", StringComparison.OrdinalIgnoreCase) Then
            Dim waitingText As String = Nothing
            Dim waitingCount As Integer
            ' A missing or non-integer waiting_count is ignored and the shown count stays as it
            ' is.
            If e.Data IsNot Nothing AndAlso e.Data.TryGetValue("waiting_count", waitingText) AndAlso Integer.TryParse(waitingText, waitingCount) Then
                ApplyQueueWaitingCount(waitingCount)
            End If
            Return
        End If
        If Not String.Equals(e.EventName, "Hangup", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        Dim channel As String = Nothing
        If Not e.Data.TryGetValue("Channel", channel) Then
            Return
        End If
        If Not IsChannelForEndpoint(channel) Then
            Return
        End If
        Dim uniqueId As String = Nothing
        If Not e.Data.TryGetValue("Uniqueid", uniqueId) OrElse String.IsNullOrWhiteSpace(uniqueId) Then
            Return
        End If
        ' The id and timestamp are written together under the lock, so GetRecentHangupId never
        ' pairs a new id with an old time.
        SyncLock _taggingLock
            _lastHangupUniqueId = uniqueId
            _lastHangupAt = Date.Now
        End SyncLock
    End Sub

    ''' <summary>
    ''' Treats the channel as this endpoint's when it contains "/" plus _sipUser (any case),
    ''' followed by the end of the string, '-', '@' or '/'. Example: with _sipUser "101",
    ''' "PJSIP/101-0000001a" matches, but "PJSIP/1012-0001" does not, because '2' follows the token.
    ''' </summary>
    Private Function IsChannelForEndpoint(channel As String) As Boolean
        If String.IsNullOrWhiteSpace(channel) OrElse String.IsNullOrWhiteSpace(_sipUser) Then
            Return False
        End If
        Dim token As String = "/" & _sipUser
        Dim index = channel.IndexOf(token, StringComparison.OrdinalIgnoreCase)
        If index < 0 Then
            Return False
        End If
        Dim nextIndex = index + token.Length
        If nextIndex >= channel.Length Then
            Return True
        End If
        Dim nextChar = channel(nextIndex)
        Return nextChar = "-"c OrElse nextChar = "@"c OrElse nextChar = "/"c
    End Function

    ''' <summary>
    ''' Applies theme colours to the panels, dial pad, call controls, number box and call log.
    ''' Everything runs inside a Try with an empty Catch, so an exception partway through leaves the
    ''' later steps unapplied and is not reported.
    ''' </summary>
    Private Sub ApplyModernTheme()
        Try
            pnlLeftHeader.BackColor = AppTheme.BluePrimary
            pnlRight.BackColor = AppTheme.BluePrimary
            pnlRightHeader.BackColor = AppTheme.BlueDark
            pnlViewCalls.BackColor = AppTheme.BluePrimary
            pnlViewStats.BackColor = AppTheme.BluePrimary
            ' Typed as DialPadButton, not Button, so DigitColor and LettersColor are available.
            Dim dialpadButtons As DialPadButton() = {btn0, btn1, btn2, btn3, btn4, btn5, btn6, btn7, btn8, btn9, btnStar, btnHash}
            For Each btn In dialpadButtons
                btn.BackColor = AppTheme.BackgroundWhite
                btn.DigitColor = AppTheme.BluePrimary
                btn.LettersColor = AppTheme.GrayNeutral
                btn.FlatAppearance.BorderSize = 0
                btn.FlatAppearance.MouseOverBackColor = AppTheme.HoverLight
                btn.FlatAppearance.MouseDownBackColor = AppTheme.HoverDark
            Next
            pnlDialpad.BackColor = AppTheme.BackgroundWhite
            btnCall.BackColor = AppTheme.GreenSuccess
            btnCall.ForeColor = AppTheme.TextLight
            btnCall.FlatAppearance.BorderSize = 0
            InitSvgIcons()
            ' Quick register is hidden and also removed from the tab order.
            btnQuickRegister.Visible = False
            btnQuickRegister.TabStop = False
            btnHangup.BackColor = AppTheme.RedDanger
            btnHangup.FlatAppearance.BorderSize = 0
            btnHold.BackColor = AppTheme.BlueDark
            btnConference.BackColor = AppTheme.BlueDark
            btnTransfer.BackColor = AppTheme.BlueDark
            btnMute.BackColor = AppTheme.BlueDark
            btnHold.FlatAppearance.BorderSize = 0
            btnConference.FlatAppearance.BorderSize = 0
            btnTransfer.FlatAppearance.BorderSize = 0
            btnMute.FlatAppearance.BorderSize = 0
            txtNumber.BackColor = AppTheme.BluePrimary
            txtNumber.ForeColor = AppTheme.TextLight
            txtNumber.BorderStyle = BorderStyle.None
            dgvCallLog.EnableHeadersVisualStyles = False
            dgvCallLog.ColumnHeadersVisible = False
            dgvCallLog.DefaultCellStyle.BackColor = AppTheme.BackgroundWhite
            dgvCallLog.DefaultCellStyle.ForeColor = AppTheme.TextDark
            dgvCallLog.DefaultCellStyle.SelectionBackColor = AppTheme.BlueLight
            dgvCallLog.DefaultCellStyle.SelectionForeColor = AppTheme.TextLight
            dgvCallLog.GridColor = AppTheme.BorderLight
            dgvCallLog.BorderStyle = BorderStyle.None
            dgvCallLog.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            ' These run last so that state-dependent button styles, such as hold and mute,
            ' override the base colours set above.
            UpdateHoldButtonStyle()
            UpdateMuteButtonStyle()
            UpdateConferenceButtonState()
            UpdateNavSelection()
        Catch ex As Exception
        End Try
    End Sub
End Class
