Namespace Chat

    ''' <summary>
    ''' A chat partner from /api/contacts/; Id 0 is the general chat.
    ''' </summary>
    Public Class ChatContact
        Public Property Id As Integer
        Public Property Username As String
        Public Property DisplayName As String
        Public Property Extension As String
        Public Property Status As String
        Public Property StatusText As String
        Public Property IsOnline As Boolean
        Public Property UnreadCount As Integer

        Public Overrides Function ToString() As String
            Return If(String.IsNullOrWhiteSpace(DisplayName), Username, DisplayName)
        End Function
    End Class

    ''' <summary>
    ''' The phone line the login hands out.
    ''' </summary>
    Public Class SipConfig
        Public Property Username As String
        Public Property Password As String
        Public Property Domain As String
        Public Property Server As String
    End Class
End Namespace
