''' <summary>
''' Paints menus in the one colour AppTheme.BluePrimary. The renderer is built on ModernColorTable,
''' which returns that colour for borders, item highlights, pressed and selected gradients, the
''' strip and drop-down backgrounds and the image margin, and a light grey for separators.
''' OnRenderMenuItemBackground fills the content rectangle of a selected or pressed item with that
''' colour itself and leaves every other item to the base professional renderer, which draws from
''' the same table.
''' </summary>
Public Class ModernMenuRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        ' The professional renderer reads all its colours from the table passed to the base
        ' constructor.
        MyBase.New(New ModernColorTable())
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        ' Если пункт выбран или нажат, рисуем только выделение, без белого фона
        Dim mi = TryCast(e.Item, ToolStripMenuItem)
        ' Only ToolStripMenuItem has Pressed, so any other item type counts as not pressed.
        Dim pressed As Boolean = If(mi IsNot Nothing, mi.Pressed, False)
        If e.Item.Selected OrElse pressed Then
            Using b As New SolidBrush(AppTheme.BluePrimary)
                ' Only the item's content rectangle is filled, not its full bounds.
                e.Graphics.FillRectangle(b, e.Item.ContentRectangle)
            End Using
        Else
            ' Items that are neither selected nor pressed fall back to the base renderer, which
            ' takes its colours from ModernColorTable.
            MyBase.OnRenderMenuItemBackground(e)
        End If
    End Sub
End Class

Public Class ModernColorTable
    Inherits ProfessionalColorTable

    ' Переопределяем цвета для красивого меню (опционально)
    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    ''' <summary>
    ''' The begin and end colours of the selected gradient are equal, so the highlight draws as a
    ''' flat fill.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    ''' <summary>
    ''' All three pressed-gradient stops are equal, so a pressed item is drawn in one solid colour.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property


    ''' <summary>
    ''' Equal begin and end colours give the menu strip bar a solid background.
    ''' </summary>
    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    ''' <summary>
    ''' All three image-margin stops match the drop-down background, so the icon column does not
    ''' stand out.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return AppTheme.BluePrimary
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            ' The dark and light separator lines share one grey (230, 230, 230), so a separator
            ' draws as a single-tone line.
            Return Color.FromArgb(230, 230, 230)
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return Color.FromArgb(230, 230, 230)
        End Get
    End Property

End Class
