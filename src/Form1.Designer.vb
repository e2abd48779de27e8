Imports System.Windows.Forms

Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents mnuMain As MenuStrip
    Friend WithEvents mnuFile As ToolStripMenuItem
    Friend WithEvents mnuSettings As ToolStripMenuItem
    Friend WithEvents mnuSeparator1 As ToolStripSeparator
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents mnuHelp As ToolStripMenuItem
    Friend WithEvents mnuCheckUpdates As ToolStripMenuItem
    Friend WithEvents mnuHelpSeparator1 As ToolStripSeparator
    Friend WithEvents mnuAbout As ToolStripMenuItem

    Friend WithEvents mnuCloseView As ToolStripMenuItem

    Friend WithEvents mnuChatLogin As ToolStripMenuItem

    Friend WithEvents pnlRoot As Panel
    Friend WithEvents pnlLeft As Panel
    Friend WithEvents pnlRight As Panel
    Friend WithEvents pnlLeftHeader As Panel
    Friend WithEvents pnlLeftBody As Panel
    Friend WithEvents pnlNavBar As Panel
    Friend WithEvents tlpNav As TableLayoutPanel
    Friend WithEvents pnlOnlineDot As Panel
    Friend WithEvents lblRegStatus As Label
    Friend WithEvents btnQuickRegister As Button
    Friend WithEvents txtNumber As TextBox
    Friend WithEvents pnlNumberLine As Panel
    Friend WithEvents btnCall As RoundedButton
    Friend WithEvents pnlDialpad As Panel
    Friend WithEvents btn1 As DialPadButton
    Friend WithEvents btn2 As DialPadButton
    Friend WithEvents btn3 As DialPadButton
    Friend WithEvents btn4 As DialPadButton
    Friend WithEvents btn5 As DialPadButton
    Friend WithEvents btn6 As DialPadButton
    Friend WithEvents btn7 As DialPadButton
    Friend WithEvents btn8 As DialPadButton
    Friend WithEvents btn9 As DialPadButton
    Friend WithEvents btnStar As DialPadButton
    Friend WithEvents btn0 As DialPadButton
    Friend WithEvents btnHash As DialPadButton
    Friend WithEvents btnNavPhone As Button
    Friend WithEvents btnNavContacts As Button
    Friend WithEvents btnNavHistory As Button
    Friend WithEvents btnNavMessages As Button
    Friend WithEvents btnNavStats As Button
    Friend WithEvents pnlNavMessages As Panel
    Friend WithEvents lblNavMessagesBadge As Label
    Friend WithEvents lblNavAnnouncementsBadge As Label
    Friend WithEvents pnlRightHeader As Panel
    Friend WithEvents lblRightTitle As Label
    Friend WithEvents pnlRightContent As Panel
    Friend WithEvents pnlViewCalls As Panel
    Friend WithEvents lblActiveNumber As Label
    Friend WithEvents lblActiveStatus As Label
    Friend WithEvents lblActiveDuration As Label
    Friend WithEvents pnlCallControls As FlowLayoutPanel

End Class
