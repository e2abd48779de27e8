''' <summary>
''' A Panel with double buffering enabled from construction, so repaints draw off-screen first and
''' flicker less.
''' </summary>
Public Class DoubleBufferedPanel
    Inherits Panel

    Public Sub New()
        DoubleBuffered = True
    End Sub
End Class
