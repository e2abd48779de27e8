Imports System.Drawing

''' <summary>
''' Application-wide theme colors
''' Change these values to update the entire app appearance
''' </summary>
Public NotInheritable Class AppTheme

    ' Primary colors
    Public Shared ReadOnly BluePrimary As Color = Color.FromArgb(47, 79, 79)
    ''' <summary>
    ''' BluePrimary, BlueDark and BlueLight all hold the same RGB, so editing one leaves the other
    ''' two unchanged.
    ''' </summary>
    Public Shared ReadOnly BlueDark As Color = Color.FromArgb(47, 79, 79)
    Public Shared ReadOnly BlueLight As Color = Color.FromArgb(47, 79, 79)

    ' Green variants
    Public Shared ReadOnly GreenSuccess As Color = Color.FromArgb(39, 174, 96)
    Public Shared ReadOnly GreenSeaGreen As Color = Color.SeaGreen

    ' Accent colors
    Public Shared ReadOnly RedDanger As Color = Color.FromArgb(231, 76, 60)
    Public Shared ReadOnly OrangeWarning As Color = Color.Orange
    Public Shared ReadOnly PurpleViolet As Color = Color.DarkViolet
    Public Shared ReadOnly GrayNeutral As Color = Color.FromArgb(80, 80, 80)

    ' Status bar colors (for stats)
    Public Shared ReadOnly StatsTalk As Color = Color.FromArgb(46, 204, 113)    ' Green - Talk
    Public Shared ReadOnly StatsBusy As Color = Color.FromArgb(155, 89, 182)    ' Purple - Busy
    ''' <summary>
    ''' Same RGB as RedDanger, so Away and danger states look identical.
    ''' </summary>
    Public Shared ReadOnly StatsAway As Color = Color.FromArgb(231, 76, 60)    ' Red - Away
    Public Shared ReadOnly StatsIdle As Color = Color.FromArgb(243, 156, 18)   ' Yellow - Idle

    ' Background colors
    Public Shared ReadOnly BackgroundWhite As Color = Color.White
    Public Shared ReadOnly BackgroundLight As Color = Color.FromArgb(240, 242, 245)

    ' Text colors
    Public Shared ReadOnly TextDark As Color = Color.FromArgb(20, 20, 20)
    Public Shared ReadOnly TextLight As Color = Color.White
    Public Shared ReadOnly TextMuted As Color = Color.FromArgb(100, 100, 100)

    ' Border/Separator colors
    Public Shared ReadOnly BorderLight As Color = Color.FromArgb(220, 220, 220)
    ''' <summary>
    ''' Alpha 30 of 255 makes black about 12% opaque over whatever is underneath.
    ''' </summary>
    Public Shared ReadOnly SeparatorAlpha As Color = Color.FromArgb(30, 0, 0, 0)
    ''' <summary>
    ''' Alpha 20 of 255 is about 8% opacity, fainter than SeparatorAlpha.
    ''' </summary>
    Public Shared ReadOnly NumberLineAlpha As Color = Color.FromArgb(20, 0, 0, 0)

    ' Hover colors
    Public Shared ReadOnly HoverLight As Color = Color.FromArgb(250, 250, 250)
    Public Shared ReadOnly HoverDark As Color = Color.FromArgb(230, 230, 230)

    ' Online status indicator
    Public Shared ReadOnly OnlineDot As Color = Color.FromArgb(46, 204, 113)   ' Green dot for online
    Public Shared ReadOnly OfflineDot As Color = Color.FromArgb(149, 165, 166) ' Gray dot for offline

    ''' <summary>
    ''' The private constructor and NotInheritable together leave only shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
