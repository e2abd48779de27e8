' Reads and writes per-user application settings as values under AppSettings.RegistryPath in
' HKEY_CURRENT_USER, with the SIP password protected by DPAPI and stored as Base64 text. Generic
' string and integer get/set helpers swallow every exception, and the readers fall back to a
' caller-supplied default. The Load and Save wrappers tie each setting to a fixed value name and
' default. Booleans are stored as 1 or 0 and read back as nonzero. Retention day counts pass
' through NormalizeRetentionDays on both load and save, so stored and returned values stay
' clamped.
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Public NotInheritable Class SettingsHelper
    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function EncryptPassword(password As String) As String
        If String.IsNullOrEmpty(password) Then
            Return ""
        End If

        Try
            ' No extra entropy and CurrentUser scope mean only the same Windows user account can
            ' unprotect the bytes; the Base64 form is what gets written to the registry.
            Dim bytes() As Byte = ProtectedData.Protect(Encoding.UTF8.GetBytes(password), Nothing, DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(bytes)
        Catch
            ' If protection fails, the result is an empty string, so SaveSipSettings would store
            ' an empty Password value rather than the plain text.
            Return ""
        End Try
    End Function

    Public Shared Function DecryptPassword(encryptedPassword As String) As String
        If String.IsNullOrEmpty(encryptedPassword) Then
            Return ""
        End If

        Try
            ' This reverses EncryptPassword: Base64-decode, then unprotect for the current user,
            ' then decode as UTF-8.
            Dim bytes() As Byte = ProtectedData.Unprotect(Convert.FromBase64String(encryptedPassword), Nothing, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(bytes)
        Catch
            ' Any failure, such as text that is not Base64 or data protected under another
            ' account, returns the input unchanged, so a value stored unencrypted comes back as
            ' is.
            Return encryptedPassword
        End Try
    End Function

    Public Shared Function GetRegistryValue(subKeyPath As String, valueName As String, Optional defaultValue As String = "") As String
        Try
            Using key = Registry.CurrentUser.OpenSubKey(subKeyPath)
                If key IsNot Nothing Then
                    ' GetValue yields defaultValue when the name is absent, and ToString turns
                    ' non-string kinds into text, so a DWORD 5 is read as "5". A missing key skips
                    ' this and falls through to the final Return.
                    Return key.GetValue(valueName, defaultValue).ToString()
                End If
            End Using
        Catch
        End Try

        Return defaultValue
    End Function

    Public Shared Sub SetRegistryValue(subKeyPath As String, valueName As String, value As String)
        Try
            ' CreateSubKey opens the key or creates it, so the first save works on a profile that
            ' has no settings yet.
            Using key = Registry.CurrentUser.CreateSubKey(subKeyPath)
                ' Nothing is replaced by an empty string because RegistryKey.SetValue throws on a
                ' null value.
                key.SetValue(valueName, If(value, ""))
            End Using
        Catch
        End Try
    End Sub

    Public Shared Function GetRegistryInt(subKeyPath As String, valueName As String, Optional defaultValue As Integer = 0) As Integer
        Try
            Using key = Registry.CurrentUser.OpenSubKey(subKeyPath)
                If key IsNot Nothing Then
                    ' CInt converts the stored value, so a string "7" also reads as 7; a
                    ' non-numeric string throws and the catch returns defaultValue.
                    Return CInt(key.GetValue(valueName, defaultValue))
                End If
            End Using
        Catch
        End Try

        Return defaultValue
    End Function

    Public Shared Sub SetRegistryInt(subKeyPath As String, valueName As String, value As Integer)
        Try
            Using key = Registry.CurrentUser.CreateSubKey(subKeyPath)
                ' An Integer argument is written as a DWORD value.
                key.SetValue(valueName, value)
            End Using
        Catch
        End Try
    End Sub

    Public Shared Function LoadSipServer() As String
        Return GetRegistryValue(AppSettings.RegistryPath, "Server")
    End Function

    Public Shared Function LoadSipUser() As String
        Return GetRegistryValue(AppSettings.RegistryPath, "User")
    End Function

    Public Shared Function LoadSipPassword() As String
        ' An absent Password value reads as "", which DecryptPassword passes straight back as "".
        Return DecryptPassword(GetRegistryValue(AppSettings.RegistryPath, "Password"))
    End Function

    Public Shared Function LoadSipPort() As String
        ' The port is kept as text and defaults to AppSettings.DefaultSipPort.
        Return GetRegistryValue(AppSettings.RegistryPath, "Port", AppSettings.DefaultSipPort)
    End Function

    Public Shared Function LoadSipTransport() As Integer
        Return GetRegistryInt(AppSettings.RegistryPath, "Transport")
    End Function

    Public Shared Function LoadRingtone() As String
        Return GetRegistryValue(AppSettings.RegistryPath, "Ringtone")
    End Function

    Public Shared Function LoadExternalAppPath() As String
        Return GetRegistryValue(AppSettings.RegistryPath, "ExternalAppPath")
    End Function

    Public Shared Function LoadExternalAppArgs() As String
        Return GetRegistryValue(AppSettings.RegistryPath, "ExternalAppArgs")
    End Function

    Public Shared Function LoadExternalAppEnabled() As Boolean
        Return GetRegistryInt(AppSettings.RegistryPath, "ExternalAppEnabled") <> 0
    End Function

    Public Shared Function LoadNotificationSoundEnabled() As Boolean
        ' The default of 1 means the sound counts as enabled until it has been saved as off.
        Return GetRegistryInt(AppSettings.RegistryPath, "NotificationSoundEnabled", 1) <> 0
    End Function

    Public Shared Function LoadCallEndedSoundEnabled() As Boolean
        Return GetRegistryInt(AppSettings.RegistryPath, "CallEndedSoundEnabled", 1) <> 0
    End Function

    Public Shared Function LoadFreeWindowModeEnabled() As Boolean
        Return GetRegistryInt(AppSettings.RegistryPath, "FreeWindowModeEnabled") <> 0
    End Function

    Public Shared Function LoadRecordingRetentionDays() As Integer
        Return NormalizeRetentionDays(GetRegistryInt(AppSettings.RegistryPath, "RecordingRetentionDays", AppSettings.DefaultRecordingRetentionDays), AppSettings.DefaultRecordingRetentionDays)
    End Function

    Public Shared Function LoadCallHistoryRetentionDays() As Integer
        ' History retention falls back to the normalized recording retention when its own value is
        ' missing, so a stored recording value of 30 with no history value makes this return 30
        ' too.
        Dim defaultDays = LoadRecordingRetentionDays()
        Return NormalizeRetentionDays(GetRegistryInt(AppSettings.RegistryPath, "CallHistoryRetentionDays", defaultDays), defaultDays)
    End Function

    Public Shared Function LoadMicrophoneIndex() As Integer
        ' -1 is returned when nothing is stored, which keeps the unset case apart from device
        ' index 0.
        Return GetRegistryInt(AppSettings.RegistryPath, "MicrophoneIndex", -1)
    End Function

    Public Shared Function LoadSpeakerIndex() As Integer
        Return GetRegistryInt(AppSettings.RegistryPath, "SpeakerIndex", -1)
    End Function

    Public Shared Function LoadWindowWidth() As Integer
        ' 0 is returned when no size has been saved.
        Return GetRegistryInt(AppSettings.RegistryPath, "WindowWidth", 0)
    End Function

    Public Shared Function LoadWindowHeight() As Integer
        Return GetRegistryInt(AppSettings.RegistryPath, "WindowHeight", 0)
    End Function

    Public Shared Function LoadExpandedWindowWidth() As Integer
        Return GetRegistryInt(AppSettings.RegistryPath, "WindowExpandedWidth", 0)
    End Function

    Public Shared Sub SaveSipSettings(server As String, user As String, password As String, port As String, transport As Integer, ringtone As String)
        Try
            ' All values are written through one open key. An exception partway through leaves the
            ' earlier values written and skips the rest without any signal.
            Using key = Registry.CurrentUser.CreateSubKey(AppSettings.RegistryPath)
                key.SetValue("Server", server)
                key.SetValue("User", user)
                key.SetValue("Port", port)
                key.SetValue("Transport", transport)
                key.SetValue("Ringtone", ringtone)
                ' A blank or whitespace password removes the stored value instead of encrypting
                ' whitespace; False suppresses the error when no value exists.
                If String.IsNullOrWhiteSpace(password) Then
                    key.DeleteValue("Password", False)
                Else
                    key.SetValue("Password", EncryptPassword(password))
                End If
            End Using
        Catch
        End Try
    End Sub

    Public Shared Function LoadExternalAppTrigger() As Integer
        Return GetRegistryInt(AppSettings.RegistryPath, "ExternalAppTrigger")
    End Function

    Public Shared Sub SaveExternalAppSettings(path As String, args As String, enabled As Boolean, trigger As Integer)
        SetRegistryValue(AppSettings.RegistryPath, "ExternalAppPath", path)
        SetRegistryValue(AppSettings.RegistryPath, "ExternalAppArgs", args)
        SetRegistryInt(AppSettings.RegistryPath, "ExternalAppEnabled", If(enabled, 1, 0))
        SetRegistryInt(AppSettings.RegistryPath, "ExternalAppTrigger", trigger)
    End Sub

    Public Shared Sub SaveNotificationSettings(soundEnabled As Boolean)
        SetRegistryInt(AppSettings.RegistryPath, "NotificationSoundEnabled", If(soundEnabled, 1, 0))
    End Sub

    Public Shared Sub SaveCallEndedSoundEnabled(enabled As Boolean)
        SetRegistryInt(AppSettings.RegistryPath, "CallEndedSoundEnabled", If(enabled, 1, 0))
    End Sub

    Public Shared Sub SaveFreeWindowModeEnabled(enabled As Boolean)
        SetRegistryInt(AppSettings.RegistryPath, "FreeWindowModeEnabled", If(enabled, 1, 0))
    End Sub

    Public Shared Function LoadAlwaysOnTopEnabled() As Boolean
        Return GetRegistryInt(AppSettings.RegistryPath, "AlwaysOnTopEnabled") <> 0
    End Function

    Public Shared Sub SaveAlwaysOnTopEnabled(enabled As Boolean)
        SetRegistryInt(AppSettings.RegistryPath, "AlwaysOnTopEnabled", If(enabled, 1, 0))
    End Sub

    Public Shared Sub SaveRecordingRetentionDays(days As Integer)
        SetRegistryInt(AppSettings.RegistryPath, "RecordingRetentionDays", NormalizeRetentionDays(days, AppSettings.DefaultRecordingRetentionDays))
    End Sub

    Public Shared Sub SaveCallHistoryRetentionDays(days As Integer)
        ' The save fallback is DefaultCallHistoryRetentionDays, while loading falls back to the
        ' recording retention.
        SetRegistryInt(AppSettings.RegistryPath, "CallHistoryRetentionDays", NormalizeRetentionDays(days, AppSettings.DefaultCallHistoryRetentionDays))
    End Sub

    Public Shared Sub SaveAudioDeviceSettings(microphoneIndex As Integer, speakerIndex As Integer)
        SetRegistryInt(AppSettings.RegistryPath, "MicrophoneIndex", microphoneIndex)
        SetRegistryInt(AppSettings.RegistryPath, "SpeakerIndex", speakerIndex)
    End Sub

    ''' <summary>
    ''' Non-positive days return the default, raised to at least MinRetentionDays. Positive days are
    ''' clamped between MinRetentionDays and 365. For example, 500 gives 365, and 0 gives the
    ''' default, or MinRetentionDays if the default is smaller.
    ''' </summary>
    Private Shared Function NormalizeRetentionDays(days As Integer, defaultValue As Integer) As Integer
        Dim safeDefault = Math.Max(AppSettings.MinRetentionDays, defaultValue)
        If days <= 0 Then
            Return safeDefault
        End If

        Return Math.Max(AppSettings.MinRetentionDays, Math.Min(365, days))
    End Function

    Public Shared Sub SaveWindowSize(width As Integer, height As Integer)
        ' Negative sizes are stored as 0, the same value the loaders return when nothing is saved.
        SetRegistryInt(AppSettings.RegistryPath, "WindowWidth", Math.Max(0, width))
        SetRegistryInt(AppSettings.RegistryPath, "WindowHeight", Math.Max(0, height))
    End Sub

    Public Shared Sub SaveExpandedWindowWidth(width As Integer)
        SetRegistryInt(AppSettings.RegistryPath, "WindowExpandedWidth", Math.Max(0, width))
    End Sub
End Class
