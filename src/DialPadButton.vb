''' <summary>
''' Button that draws a centered digit with an optional line of smaller letters below it, replacing
''' the base Button painting entirely. The constructor sets flat, borderless, double-buffered
''' defaults, and OnPaint draws everything from Text, LettersText and the font and color properties.
''' </summary>
Public Class DialPadButton
    Inherits Button

    ' Текст под цифрой (буквы)
    Public Property LettersText As String = ""

    ''' <summary>
    ''' When left as Nothing, OnPaint builds a temporary default font on each paint and disposes it
    ''' afterwards. A font assigned here is never disposed by the button.
    ''' </summary>
    Public Property DigitFont As Font
    Public Property LettersFont As Font

    ' Цвет цифры
    Public Property DigitColor As Color = Color.Black

    ' Цвет букв
    Public Property LettersColor As Color = Color.Gray

    Public Sub New()
        ' дефолтные стили
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        BackColor = Color.White
        ForeColor = Color.FromArgb(20, 20, 20)
        TextAlign = ContentAlignment.MiddleCenter
        DoubleBuffered = True
    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        Dim g = pevent.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' фон
        g.Clear(BackColor)

        ' тексты
        Dim digit As String = Me.Text       ' основная цифра/символ на кнопке
        Dim letters As String = LettersText ' под-текст

        ' задаём размеры шрифтов по умолчанию, если нет
        Dim fontDigit As Font = If(Me.DigitFont, New Font("Segoe UI", Me.Font.Size + 1.0F, FontStyle.Bold))
        ' The default letters font is 40% of the control font but never below 7pt: a 12pt Font
        ' gives 7pt (4.8 clamped), and a 20pt Font gives 8pt.
        Dim fontLetters As Font = If(Me.LettersFont, New Font("Segoe UI", Math.Max(7.0F, Me.Font.Size * 0.4F), FontStyle.Bold))

        ' меряем
        Dim sizeDigit = g.MeasureString(digit, fontDigit)
        Dim sizeLetters = If(String.IsNullOrEmpty(letters), SizeF.Empty, g.MeasureString(letters, fontLetters))

        ' центрируем всё вертикально и горизонтально
        Dim totalHeight = sizeDigit.Height + sizeLetters.Height + 2.0F
        ' Centering assumes a 2px gap, but the letters are drawn 4px up into the digit's box. The
        ' drawn pair is therefore 6px shorter than the measured block and sits about 3px above
        ' true center. With no letters, sizeLetters is empty and the digit sits 1px above center.
        Dim topY = (ClientRectangle.Height - totalHeight) / 2.0F

        Dim xDigit = (ClientRectangle.Width - sizeDigit.Width) / 2.0F
        Dim yDigit = topY

        Dim xLetters = (ClientRectangle.Width - sizeLetters.Width) / 2.0F
        Dim yLetters = yDigit + sizeDigit.Height - 4.0F

        ' рисуем цифру
        Using br As New SolidBrush(DigitColor)
            g.DrawString(digit, fontDigit, br, xDigit, yDigit)
        End Using

        ' рисуем буквы (если есть)
        If Not String.IsNullOrEmpty(letters) Then
            Using brL As New SolidBrush(LettersColor)
                g.DrawString(letters, fontLetters, brL, xLetters, yLetters)
            End Using
        End If

        ' Only the default fonts made above belong to this paint.
        If Me.DigitFont Is Nothing Then fontDigit.Dispose()
        If Me.LettersFont Is Nothing Then fontLetters.Dispose()
    End Sub

End Class
