' Event argument types carry SIP registration state, status text and colour, incoming-call details
' and call records to subscribers. Each is filled through its constructor, and only the
' registration arguments are read-only and normalise their inputs.
Namespace Services
Public NotInheritable Class SipRegistrationStateEventArgs
    Inherits EventArgs

    Public ReadOnly Property State As SipRegistrationState
    Public ReadOnly Property Message As String
    Public ReadOnly Property RetryAfterSeconds As Integer

    Public Sub New(state As SipRegistrationState,
                   Optional message As String = "",
                   Optional retryAfterSeconds As Integer = 0)
        Me.State = state
        ' A Nothing message becomes an empty string, so handlers can read Message without a null
        ' check.
        Me.Message = If(message, "")
        ' Negative retry delays are clamped to zero: for example, -5 gives 0, while 30 stays 30.
        Me.RetryAfterSeconds = Math.Max(0, retryAfterSeconds)
    End Sub
End Class

Public Class SipStatusEventArgs
    Inherits EventArgs
    Public Property Text As String
    Public Property StatusColor As System.Drawing.Color
    Public Sub New(text As String, color As System.Drawing.Color)
        Me.Text = text
        Me.StatusColor = color
    End Sub
End Class

Public Class IncomingCallEventArgs
    Inherits EventArgs
    Public Property CallerId As String
    Public Property CallId As String
    Public Property UserAgentServer As SIPSorcery.SIP.App.ISIPServerUserAgent
    Public Property Request As SIPSorcery.SIP.SIPRequest
    Public Sub New(callerId As String, callId As String, uas As SIPSorcery.SIP.App.ISIPServerUserAgent, request As SIPSorcery.SIP.SIPRequest)
        Me.CallerId = callerId
        Me.CallId = callId
        Me.UserAgentServer = uas
        Me.Request = request
    End Sub
End Class

Public Class CallEventArgs
    Inherits EventArgs
    Public Property Direction As String
    Public Property Number As String
    ''' <summary>
    ''' Nullable, so a call can be reported without a measured duration; it defaults to Nothing.
    ''' </summary>
    Public Property Duration As TimeSpan?
    Public Property Status As String
    Public Property IsSecondary As Boolean

    ''' <summary>
    ''' Every parameter is optional, so callers set only the fields that apply. Unset strings stay
    ''' Nothing rather than empty.
    ''' </summary>
    Public Sub New(Optional direction As String = Nothing, Optional number As String = Nothing, Optional duration As TimeSpan? = Nothing, Optional status As String = Nothing, Optional isSecondary As Boolean = False)
        Me.Direction = direction
        Me.Number = number
        Me.Duration = duration
        Me.Status = status
        Me.IsSecondary = isSecondary
    End Sub
End Class
End Namespace
