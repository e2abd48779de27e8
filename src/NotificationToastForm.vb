' A borderless, topmost toast window that appears in the bottom-right corner of the screen without
' taking focus, then hides itself after a delay. The constructor builds the accent strip and the
' two labels, and wires the timer and every click target to shared handlers. ShowToast fills in
' the text and colour, positions and rounds the window, shows it or brings it forward, and
' restarts the timer. A timer tick or a click hides the form rather than closing it, so the same
' instance can be shown again. A click also runs the callback stored by the latest ShowToast call.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class NotificationToastForm

    Private _clickAction As Action

    ''' <summary>
    ''' Returning True lets Show display the toast without taking focus from the active window.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        BackColor = Color.White
        Size = New Size(320, 88)

        _accentPanel = New Panel() With {.Dock = DockStyle.Left, .Width = 6, .BackColor = AppTheme.BluePrimary}

        _titleLabel = New Label() With {
            .AutoSize = False,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 30, 30),
            .Location = New Point(16, 12),
            .Size = New Size(292, 20),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        _messageLabel = New Label() With {
            .AutoSize = False,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .Location = New Point(16, 36),
            .Size = New Size(292, 40),
            .TextAlign = ContentAlignment.TopLeft
        }

        Controls.Add(_messageLabel)
        Controls.Add(_titleLabel)
        Controls.Add(_accentPanel)

        _closeTimer = New Timer()
        AddHandler _closeTimer.Tick, AddressOf CloseTimer_Tick

        AddHandler Click, AddressOf Toast_Click
        AddHandler _titleLabel.Click, AddressOf Toast_Click
        AddHandler _messageLabel.Click, AddressOf Toast_Click
        AddHandler _accentPanel.Click, AddressOf Toast_Click
    End Sub

    Public Sub ShowToast(owner As Form, title As String, message As String, accentColor As System.Drawing.Color, Optional durationMs As Integer = 3500, Optional onClick As Action = Nothing)
        _clickAction = onClick

        _titleLabel.Text = title
        _messageLabel.Text = message
        _accentPanel.BackColor = accentColor

        PositionToast(owner)
        ApplyRoundedRegion(12)

        If Not Visible Then
            Show(owner)
        Else
            BringToFront()
        End If

        ' Stopping the timer before setting Interval restarts the countdown, so a repeat call
        ' while the toast is visible gets the full duration. Durations under 1000 ms are raised to
        ' 1000, so 500 becomes 1000.
        _closeTimer.Stop()
        _closeTimer.Interval = Math.Max(1000, durationMs)
        _closeTimer.Start()
    End Sub

    Private Sub PositionToast(owner As Form)
        ' When owner is Nothing, the toast's own screen is used. With the 320x88 size and the 16
        ' px margin, a 1920x1040 working area puts the toast at (1584, 936).
        Dim screenBounds As Rectangle = Screen.FromControl(If(owner, Me)).WorkingArea
        Dim edgeMargin As Integer = 16
        Location = New Point(screenBounds.Right - Width - edgeMargin, screenBounds.Bottom - Height - edgeMargin)
    End Sub

    Private Sub CloseTimer_Tick(sender As Object, e As EventArgs)
        _closeTimer.Stop()
        Hide()
    End Sub

    Private Sub Toast_Click(sender As Object, e As EventArgs)
        ' The toast hides before the callback runs, so it is already gone even if the action
        ' throws or opens another window.
        _closeTimer.Stop()
        Hide()

        If _clickAction IsNot Nothing Then
            _clickAction.Invoke()
        End If
    End Sub

    Private Sub ApplyRoundedRegion(radius As Integer)
        Dim area = New Rectangle(0, 0, Width, Height)
        ' The radius is clamped between 1 and the smaller side. AddArc treats it as the size of
        ' the ellipse's bounding box, so a value of 12 gives corners with an actual radius of 6
        ' px.
        Dim adjustedRadius = Math.Max(1, Math.Min(radius, Math.Min(area.Width, area.Height)))

        Using path As New GraphicsPath()
            path.AddArc(area.X, area.Y, adjustedRadius, adjustedRadius, 180, 90)
            path.AddArc(area.Right - adjustedRadius, area.Y, adjustedRadius, adjustedRadius, 270, 90)
            path.AddArc(area.Right - adjustedRadius, area.Bottom - adjustedRadius, adjustedRadius, adjustedRadius, 0, 90)
            path.AddArc(area.X, area.Bottom - adjustedRadius, adjustedRadius, adjustedRadius, 90, 90)
            path.CloseFigure()
            Region = New Region(path)
        End Using
    End Sub


End Class
