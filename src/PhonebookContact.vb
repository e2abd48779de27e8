''' <summary>
''' A phonebook entry from /api/phonebook/. Tag is the chat user behind it, when there is one.
''' </summary>
Public Class PhonebookContact
    Public Property Id As Integer
    Public Property Name As String
    Public Property Mobile As String
    Public Property Work As String
    Public Property Internal As String
    Public Property IsOnline As Boolean
    Public Property StatusComment As String
    Public Property StatusUpdatedAt As Date?
    Public Property Tag As Chat.ChatContact
End Class

Public Class PhonebookSaveResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property Contact As PhonebookContact
End Class
