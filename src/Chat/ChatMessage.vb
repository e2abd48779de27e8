' Plain data classes for chat messages, announcements, the server's login response and WebSocket
' envelopes. Only ChatMessage holds logic: FormattedTime builds a display string by comparing
' Timestamp with the local clock.
Namespace Chat

    ''' <summary>
    ''' Represents a chat message
    ''' </summary>
    Public Class ChatMessage
        Public Property Id As Integer
        Public Property SenderId As Integer
        Public Property SenderName As String
        Public Property RecipientId As Integer
        Public Property RecipientName As String
        Public Property Text As String
        Public Property Timestamp As DateTime
        Public Property IsRead As Boolean
        Public Property IsOutgoing As Boolean

        ''' <summary>
        ''' Only the date part of Timestamp is compared with DateTime.Today, so the result follows
        ''' the machine's clock. A message stamped 23:50 on the previous day gets the yesterday
        ''' label plus "23:50", while one from three days ago falls through to day.month plus time.
        ''' </summary>
        ReadOnly Property FormattedTime As String
            Get
                ' If message is from today, show only time
                ' If from yesterday, show "Yesterday HH:mm"
                ' Otherwise show "dd.MM HH:mm"
                If Timestamp.Date = DateTime.Today Then
                    Return Timestamp.ToString("HH:mm")
                ElseIf Timestamp.Date = DateTime.Today.AddDays(-1) Then
                    Return "Вчера " & Timestamp.ToString("HH:mm")
                Else
                    ' The year is left out, so messages on the same day and month of different
                    ' years format identically.
                    Return Timestamp.ToString("dd.MM HH:mm")
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Represents an announcement
    ''' </summary>
    Public Class Announcement
        Public Property Id As Integer
        Public Property Title As String
        Public Property Text As String
        Public Property Body As String
        Public Property Importance As String
        Public Property AuthorId As Integer
        Public Property AuthorName As String
        Public Property CreatedAt As DateTime
        Public Property IsPinned As Boolean
    End Class

    ''' <summary>
    ''' Login response from server
    ''' </summary>
    Public Class LoginResponse
        Public Property Success As Boolean
        Public Property Token As String
        Public Property UserId As Integer
        Public Property Username As String
        Public Property DisplayName As String
        Public Property Role As String
        Public Property SipConfig As SipConfig
        Public Property RecordingUploadUrl As String
        Public Property RecordingMode As String
        Public Property ErrorMessage As String
    End Class

    ''' <summary>
    ''' WebSocket message envelope
    ''' </summary>
    Public Class WebSocketMessage
        Public Property Type As String
        ''' <summary>
        ''' Data is typed as Object, so consumers must cast or convert it according to the Type
        ''' string.
        ''' </summary>
        Public Property Data As Object
    End Class


End Namespace
