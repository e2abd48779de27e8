''' <summary>
''' Response from tag list API
''' </summary>
Public Class CallTagsResponse
    ''' <summary>
    ''' Not initialised here, so it may be Nothing.
    ''' </summary>
    Public Property Tags As List(Of CallTag)
    Public Property ForceTagging As Boolean
    ''' <summary>
    ''' Keeps the unparsed body alongside the parsed Tags.
    ''' </summary>
    Public Property RawJson As String
End Class
