' Plays the system beep when enabled and the call status, trimmed and case-insensitive, equals
' "Remote ended"; a null status counts as empty and playback errors are swallowed.
Imports System.Media
Namespace Services
Public NotInheritable Class CallFeedbackService
    Private Sub New()
    End Sub
    Public Shared Function IsRemoteEnded(status As String) As Boolean
        Return String.Equals((If(status, "")).Trim(), "Remote ended", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Sub PlayRemoteEndedSound(enabled As Boolean, status As String)
        If Not enabled Then Return
        If Not IsRemoteEnded(status) Then Return
        Try
            System.Media.SystemSounds.Beep.Play()
        Catch
        End Try
    End Sub
End Class
End Namespace
