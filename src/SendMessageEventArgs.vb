''' <summary>
''' Carries the recipient id and message text of a message to be sent, both fixed when constructed.
''' </summary>
Public Class SendMessageEventArgs
    Inherits EventArgs

    Public ReadOnly Property RecipientId As Integer
    Public ReadOnly Property Text As String

    Public Sub New(recipientId As Integer, text As String)
        Me.RecipientId = recipientId
        Me.Text = text
    End Sub
End Class
