' A form that stores two sound on/off flags, assigned from its constructor arguments before
' InitializeComponent builds the form.
Imports System.Windows.Forms

Public Class NotificationForm

    Public Property NotificationSoundEnabled As Boolean
    Public Property CallEndedSoundEnabled As Boolean
    Public Sub New(notificationSoundEnabled As Boolean, callEndedSoundEnabled As Boolean)
        Me.NotificationSoundEnabled = notificationSoundEnabled
        Me.CallEndedSoundEnabled = callEndedSoundEnabled
        InitializeComponent()
    End Sub

End Class
