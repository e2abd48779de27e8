''' <summary>
''' Result from saving a call tag
''' </summary>
Public Class SaveTagResult
    Public Property Success As Boolean
    ''' <summary>
    ''' Not initialised here, so it may be Nothing.
    ''' </summary>
    Public Property Message As String
End Class
