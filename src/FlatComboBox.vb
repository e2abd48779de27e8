''' <summary>
''' ComboBox that draws a one-pixel frame over its own window after the base handling of each
''' WM_PAINT and WM_NCPAINT. The frame uses BorderColor, or BackColor when BorderColor is Empty, so
''' by default the frame blends in with the background.
''' </summary>
Public Class FlatComboBox
    Inherits ComboBox

    Private _borderColor As Color = Color.Empty

    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(value As Color)
            _borderColor = value
            ' Invalidate forces a repaint, so a new frame color shows at once.
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)

        ' WM_PAINT = 0x0F, WM_NCPAINT = 0x85 (non-client paint)
        If m.Msg = &HF OrElse m.Msg = &H85 Then
            Try
                Dim frameColor = If(_borderColor = Color.Empty, BackColor, _borderColor)
                Using g As Graphics = Graphics.FromHwnd(Handle)
                    Using pen As New Pen(frameColor)
                        Dim rect = New Rectangle(0, 0, Width - 1, Height - 1)
                        g.DrawRectangle(pen, rect)
                    End Using
                End Using
            Catch
                ' ignore painting errors
            End Try
        End If
    End Sub

End Class
