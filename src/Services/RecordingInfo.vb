' Carries a finished recording's file path, start time, length in seconds, direction and number;
' the event arguments pass one such record to handlers.
Namespace Services
Public Class RecordingInfo
    Public Property FilePath As String
    Public Property StartedAt As DateTime
    Public Property DurationSeconds As Integer
    Public Property Direction As String
    Public Property Number As String
    Public Property SipCallId As String
End Class

Public Class RecordingReadyEventArgs
    Inherits EventArgs

    Public ReadOnly Property Info As RecordingInfo

    Public Sub New(info As RecordingInfo)
        Me.Info = info
    End Sub
End Class
End Namespace
