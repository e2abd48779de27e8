''' <summary>
''' Draws a borderless flat button as a filled ellipse, 50×50 by default, so a non-square size gives
''' an oval. Each paint first fills the whole client area with the parent's back color, or white
''' when there is no parent, so the corners outside the ellipse blend in. It then fills the ellipse,
''' inset one pixel, in BackColor. The fill is lightened 10% under the cursor and darkened 10% while
''' the left button is also down. That state is read from the live cursor position and mouse buttons
''' at paint time, which is why mouse enter, leave, down and up each invalidate. An Image is
''' centered at its own size, and Text is drawn centered only when there is no Image.
''' </summary>
Public Class RoundedButton
    Inherits Button

    Public Sub New()
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        Size = New Size(50, 50)
        Cursor = Cursors.Hand
    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        Dim g = pevent.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

        If Parent IsNot Nothing Then
            Using brush As New SolidBrush(Parent.BackColor)
                g.FillRectangle(brush, ClientRectangle)
            End Using
        Else
            g.Clear(Color.White)
        End If

        Dim r = ClientRectangle
        r.Inflate(-1, -1)

        Dim fillColor = Me.BackColor
        Dim pos = PointToClient(Cursor.Position)
        If ClientRectangle.Contains(pos) Then
            If (Control.MouseButtons And MouseButtons.Left) <> 0 Then
                fillColor = ControlPaint.Dark(Me.BackColor, 0.1F)
            Else
                fillColor = ControlPaint.Light(Me.BackColor, 0.1F)
            End If
        End If

        Using brush As New SolidBrush(fillColor)
            g.FillEllipse(brush, r)
        End Using

        If Image IsNot Nothing Then
            Dim w = Image.Width
            Dim h = Image.Height
            Dim x = (Width - w) \ 2
            Dim y = (Height - h) \ 2
            g.DrawImage(Image, x, y, w, h)
        End If

        If Not String.IsNullOrEmpty(Me.Text) AndAlso Image Is Nothing Then
            Using sf As New StringFormat With {
                .Alignment = StringAlignment.Center,
                .LineAlignment = StringAlignment.Center
            }, brush As New SolidBrush(Me.ForeColor)
                g.DrawString(Me.Text, Me.Font, brush, r, sf)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        Invalidate()
    End Sub

End Class
