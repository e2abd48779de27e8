''' <summary>
''' Event data carrying a user id, a status code and its display text, stamped with the local time
''' at construction.
''' </summary>
Public Class OperatorStatusEventArgs
    Inherits EventArgs

    Public ReadOnly Property UserId As Integer
    Public ReadOnly Property Status As String
    Public ReadOnly Property StatusText As String
    Public ReadOnly Property UpdatedAt As Date = Date.Now

    Public Sub New(ByVal userId As Integer, ByVal status As String, ByVal statusText As String)
        Me.UserId = userId
        Me.Status = status
        Me.StatusText = statusText
    End Sub

End Class
