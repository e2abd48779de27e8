' Private enumerations for Form1's main views, presence states and contact icon kinds.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Members number from zero, so Calls is the default of an unset MainView.
    ''' </summary>
    Private Enum MainView
        Calls
        Outbound
        Contacts
        History
        Messages
        Stats
    End Enum

    Private Enum PresenceStatus
        Online
        Away
        Offline
    End Enum

    Private Enum ContactIconType
        CallIcon
        EditIcon
        DeleteIcon
    End Enum
End Class
