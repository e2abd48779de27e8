Imports System.Windows.Forms

Partial Class NotificationToastForm
    Inherits Form

    Private ReadOnly _titleLabel As Label
    Private ReadOnly _messageLabel As Label
    Private ReadOnly _accentPanel As Panel
    Private ReadOnly _closeTimer As Timer

End Class
