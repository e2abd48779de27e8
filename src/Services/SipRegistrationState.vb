Namespace Services
''' <summary>
''' Members have no explicit values, so Disconnected is 0 and the default; reordering changes their
''' numbers.
''' </summary>
Public Enum SipRegistrationState
    ''' <summary>SIP service stopped or not configured</summary>
    Disconnected

    ''' <summary>REGISTER message sent, waiting for response</summary>
    Registering

    ''' <summary>Successfully registered with SIP server</summary>
    Registered

    ''' <summary>Attempting to reconnect after failure</summary>
    Reconnecting

    ''' <summary>Registration failed with permanent error</summary>
    Failed
End Enum
End Namespace
