''' <summary>
''' Holds process-wide configuration as shared properties. Most are fixed when the type initializes,
''' but CurrentOperatorId and RecordingMode are writable and change the results derived from them.
''' GetProfileRoot chooses a per-operator folder under the local application data directory, and the
''' call history, contacts and recordings helpers append their names to it. The parameterless path
''' properties recompute on every read, so they follow whatever operator id is current at that
''' moment.
''' </summary>
Public NotInheritable Class AppSettings

    Public Shared ReadOnly Property RegistrationExpiry As Integer = 300
    Public Shared ReadOnly Property RegistrationAttemptTimeoutSeconds As Integer = 20
    Public Shared ReadOnly Property RegistrationFailureRetrySeconds As Integer = 30
    Public Shared ReadOnly Property RegistrationMaxAuthAttempts As Integer = 3
    Public Shared ReadOnly Property DefaultSipPort As String = "5060"

    ' ==================== Timeouts (milliseconds) ====================
    Public Shared ReadOnly Property RingTimeoutMs As Integer = 30000       ' 30 seconds
    ''' <summary>
    ''' The suffix gives the unit: Ms values are milliseconds and Seconds values are seconds, so
    ''' check it before passing a value to an API that expects the other unit.
    ''' </summary>
    Public Shared ReadOnly Property KeepAliveIntervalMs As Integer = 20000 ' 20 seconds
    Public Shared ReadOnly Property CallDurationUpdateMs As Integer = 1000 ' 1 second
    Public Shared ReadOnly Property HttpTimeoutSeconds As Integer = 30
    Public Shared ReadOnly Property FormCloseTimeoutMs As Integer = 2000   ' 2 seconds
    Public Shared ReadOnly Property QueueDetailsRefreshMs As Integer = 5000
    Public Shared ReadOnly Property MissedCallsRefreshMs As Integer = 20000

    ' ==================== Call Audio ====================
    Public Shared ReadOnly Property AudioForcePcmaOnly As Boolean = True
    Public Shared ReadOnly Property AudioRtpReorderBufferEnabled As Boolean = True
    Public Shared ReadOnly Property AudioRtpReorderBufferMs As Integer = 120
    Public Shared ReadOnly Property AudioRtpPortRangeStart As Integer = 30000
    Public Shared ReadOnly Property AudioRtpPortRangeEnd As Integer = 39999
    Public Shared ReadOnly Property AudioRtpSessionCreateAttempts As Integer = 2
    Public Shared ReadOnly Property AudioRtpBindRetryDelayMs As Integer = 200
    Public Shared ReadOnly Property AudioRaiseProcessPriorityHigh As Boolean = True
    Public Shared ReadOnly Property AudioMinThreadPoolWorkers As Integer = 16
    Public Shared ReadOnly Property AudioMinThreadPoolIoThreads As Integer = 16

    ' ==================== Call / Transfer / WS ====================
    Public Shared ReadOnly Property DeclineCooldownSeconds As Integer = 20
    Public Shared ReadOnly Property BlindTransferResponseTimeoutSeconds As Integer = 5
    Public Shared ReadOnly Property WsKeepAliveSeconds As Integer = 30
    Public Shared ReadOnly Property WsMaxReconnectAttempts As Integer = 5
    Public Shared ReadOnly Property WsReconnectDelayMs As Integer = 3000

    ' ==================== API Servers ====================
    Public Shared ReadOnly Property PrimaryApiHost As String = "pbx.example"
    Public Shared ReadOnly Property PrimaryApiFallbackIp As String = "203.0.113.10"

    ' ==================== Current Operator ====================
    Public Shared Property CurrentOperatorId As Integer = 0

    ' ==================== Paths ====================
    Private Shared ReadOnly Property ProfilesRoot As String =
        IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "OmniPhone",
            "Profiles")

    Public Shared Function GetProfileRoot(Optional operatorId As Integer? = Nothing) As String
        Dim id = If(operatorId, CurrentOperatorId)
        Dim folderName = If(id > 0, id.ToString(), "unknown")
        Return IO.Path.Combine(ProfilesRoot, folderName)
    End Function

    ''' <summary>
    ''' Only builds a path string; no folder or file is created or checked here, so callers must
    ''' ensure the profile directory exists before writing.
    ''' </summary>
    Public Shared Function GetCallHistoryFile(Optional operatorId As Integer? = Nothing) As String
        Return IO.Path.Combine(GetProfileRoot(operatorId), "call_history.csv")
    End Function

    Public Shared Function GetContactsFile(Optional operatorId As Integer? = Nothing) As String
        Return IO.Path.Combine(GetProfileRoot(operatorId), "contacts.csv")
    End Function

    Public Shared Function GetRecordingsRoot(Optional operatorId As Integer? = Nothing) As String
        Return IO.Path.Combine(GetProfileRoot(operatorId), "Recordings")
    End Function

    ''' <summary>
    ''' Recomputed on each read rather than cached, so setting CurrentOperatorId later redirects
    ''' subsequent reads to that operator's file; a value captured earlier keeps pointing at the old
    ''' folder.
    ''' </summary>
    Public Shared ReadOnly Property CallHistoryFile As String
        Get
            Return GetCallHistoryFile()
        End Get
    End Property

    Public Shared ReadOnly Property ContactsFile As String
        Get
            Return GetContactsFile()
        End Get
    End Property

    ''' <summary>
    ''' A bare file name with no directory part, not placed under the profile root like the other
    ''' paths.
    ''' </summary>
    Public Shared ReadOnly Property SipLogFile As String = "sip_log.txt"

    Public Shared ReadOnly Property RecordingsRoot As String
        Get
            Return GetRecordingsRoot()
        End Get
    End Property

    ' ==================== Retention ====================
    Public Shared ReadOnly Property MinRetentionDays As Integer = 1
    Public Shared ReadOnly Property DefaultRecordingRetentionDays As Integer = 35
    Public Shared ReadOnly Property DefaultCallHistoryRetentionDays As Integer = 35

    ' ==================== Recording ====================
    Public Shared ReadOnly Property RecordingModeMono As String = "mono"
    Public Shared ReadOnly Property RecordingModeStereo As String = "stereo"
    ''' <summary>
    ''' LocalRecordingEnabled compares this with the stereo constant ignoring case, so "Stereo" also
    ''' enables it, while the default mono value, any other string or Nothing leaves it disabled.
    ''' </summary>
    Public Shared Property RecordingMode As String = RecordingModeMono
    Public Shared ReadOnly Property LocalRecordingEnabled As Boolean
        Get
            Return String.Equals(RecordingMode, RecordingModeStereo, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ' ==================== Registry ====================
    Public Shared ReadOnly Property RegistryPath As String = "Software\OmniPhone"
    Public Shared ReadOnly Property ChatRegistryPath As String = "Software\OmniPhone\Chat"

    ' ==================== UI ====================
    Public Shared ReadOnly Property ExpandedFormWidth As Integer = 820
    Public Shared ReadOnly Property MinFormWidth As Integer = 600

    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared and is used through the
    ''' class name.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
