''' <summary>
''' Brackets are required because Call is a Visual Basic keyword.
''' </summary>
Public Class [Call]
    Public Property Number As String
    Public Property Description As String
End Class
