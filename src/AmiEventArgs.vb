''' <summary>
''' Carries one received AMI event: its name and its fields as read-only name-value string pairs.
''' </summary>
Public Class AmiEventArgs
    Inherits EventArgs

    Public ReadOnly Property EventName As String
    Public ReadOnly Property Data As IReadOnlyDictionary(Of String, String)

    Public Sub New(eventName As String, data As IReadOnlyDictionary(Of String, String))
        _EventName = eventName
        _Data = data
    End Sub
End Class
