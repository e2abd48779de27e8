Partial Class ChatPanel
    Inherits System.Windows.Forms.Panel

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _typingTimer?.Dispose()
            _dummyImageList?.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private WithEvents pnlContactsList As Panel
    Private WithEvents pnlChatArea As Panel
    Private WithEvents pnlAnnouncements As Panel

    Private WithEvents pnlChatHeader As Panel
    Private WithEvents pnlMessages As Panel
    Private WithEvents pnlInput As Panel

    Private WithEvents lstContacts As ListView
    Private WithEvents txtSearch As TextBox
    Private WithEvents btnAnnouncements As Button

    Private WithEvents lblChatTitle As Label
    Private WithEvents lblOnlineStatus As Label
    Private WithEvents pnlOnlineDot As Panel

    Private WithEvents txtMessage As TextBox
    Private WithEvents btnSend As Button
    Private WithEvents btnBack As Button

    Private WithEvents pnlAnnouncementsHeader As Panel
    Private WithEvents lblAnnouncementsTitle As Label
    Private WithEvents btnAnnouncementsBack As Button
    Private WithEvents btnAnnouncementAdd As Button
    Private WithEvents pnlAnnouncementsList As FlowLayoutPanel
End Class
