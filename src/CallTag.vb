''' <summary>
''' Represents a call tag/category from the API
''' </summary>
Public Class CallTag
    Public Property Id As Integer
    Public Property Name As String
    ''' <summary>
    ''' Nullable, so a tag can exist without a parent.
    ''' </summary>
    Public Property ParentId As Integer?
End Class
