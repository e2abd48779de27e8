' Fixed numeric codes for chat socket message kinds, including presence and error.
Namespace Chat
Public Enum WebSocketMessageType
    Message = 0
    Typing = 1
    Read = 2
    Online = 3
    Offline = 4
    ErrorMessage = 5
End Enum
End Namespace
