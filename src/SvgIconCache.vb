' Supplies bitmaps of embedded SVG resources at a square pixel size, rendering each name and size
' once and keeping the result in one process-wide dictionary guarded by CacheLock. TryGet reads
' the resource text, renders it through the Svg library and stores it; returned images are the
' cached instances, so disposing one would leave a disposed image in the cache. DisposeAll frees
' every entry and empties the cache.
Imports System.Drawing
Imports System.Reflection
Imports System.IO

Friend NotInheritable Class SvgIconCache
    Private Shared ReadOnly CacheLock As New Object()
    Private Shared ReadOnly Cache As New Dictionary(Of String, Image)(StringComparer.[Ordinal])

    Public Sub New()
    End Sub

    Public Shared Function TryGet(resourceName As String, sizePx As Integer) As Image
        If String.IsNullOrWhiteSpace(resourceName) OrElse sizePx <= 0 Then
            Return Nothing
        End If

        ' "Icon.svg" at 16 and 24 pixels gives the keys "Icon.svg|16" and "Icon.svg|24", which are
        ' cached separately.
        Dim cacheKey = $"{resourceName}|{sizePx}"
        SyncLock CacheLock
            Dim existing As Image = Nothing
            If Cache.TryGetValue(cacheKey, existing) Then
                Return existing
            End If
        End SyncLock

        ' Rendering runs outside the lock, so two threads missing the same key may both render;
        ' the later one frees its own copy and returns the stored entry.
        Try
            Dim bmp = RenderSvg(ReadEmbeddedText(resourceName), sizePx)
            SyncLock CacheLock
                Dim stored As Image = Nothing
                If Cache.TryGetValue(cacheKey, stored) Then
                    bmp.Dispose()
                    Return stored
                End If
                Cache(cacheKey) = bmp
            End SyncLock
            Return bmp
        Catch
            ' A missing resource or a bad SVG returns Nothing and caches nothing, so a later call
            ' tries again.
            Return Nothing
        End Try
    End Function

    Public Shared Sub DisposeAll()
        SyncLock CacheLock
            For Each img In Cache.Values
                Try
                    img.Dispose()
                Catch
                End Try
            Next
            Cache.Clear()
        End SyncLock
    End Sub

    Private Shared Function ReadEmbeddedText(resourceName As String) As String
        Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            ' Thrown so that TryGet's Catch turns an unknown name into Nothing.
            If s Is Nothing Then Throw New FileNotFoundException($"Embedded resource not found: {resourceName}")
            Using sr As New StreamReader(s)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    Private Shared Function RenderSvg(svgXml As String, sizePx As Integer) As Bitmap
        Dim doc = Svg.SvgDocument.FromSvg(Of Svg.SvgDocument)(svgXml)

        ' Render SVGs at 96 PPI to preserve consistent stroke weight and sizing.
        doc.Ppi = 96

        Dim bmp = doc.Draw(sizePx, sizePx)
        bmp.SetResolution(96, 96)
        Return bmp
    End Function
End Class
