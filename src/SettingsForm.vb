' Provides a settings dialog for the audio devices, volume, ringtone and retention periods, and
' reports choices to other forms through events instead of saving them itself. Callers set the
' properties, call SelectTab or the Set...Index methods, then show the form. Save raises all five
' events and closes with OK, while Test Audio, the volume slider and ringtone selection raise
' single events as the user acts. The ringtone preview keeps an NAudio reader and player in
' fields, and StopRingtonePreview releases them before each new preview and when the form closes.
Imports NAudio.Wave
Imports System.IO

Public Class SettingsForm

    'Events for other forms to subscribe to
    Public Event AudioDeviceChanged(micIndex As Integer, spkIndex As Integer)
    ''' <summary>
    ''' Raised on every slider scroll as well as on Save, so a subscriber can receive it many times
    ''' while the dialog is open.
    ''' </summary>
    Public Event VolumeChanged(volume As Integer)
    ''' <summary>
    ''' Raised as soon as a file is picked and again on Save, so subscribers see a new path even
    ''' when the dialog is then cancelled.
    ''' </summary>
    Public Event RingtoneChanged(path As String)
    Public Event RecordingRetentionChanged(days As Integer)
    Public Event CallHistoryRetentionChanged(days As Integer)

    'Private ringtone player for preview
    Private _ringtonePath As String = ""
    ''' <summary>
    ''' The player and the reader are created together in btnPlayRingtone_Click, and
    ''' StopRingtonePreview disposes both and sets them to Nothing.
    ''' </summary>
    Private _ringtonePlayer As WaveOutEvent
    Private _ringtoneReader As AudioFileReader

    ' ---------------------------------------------------------
    ' FORM LOAD
    ' ---------------------------------------------------------
    Private Sub SettingsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    ' ---------------------------------------------------------
    ' TAB NAVIGATION
    ' Handles clicks on the left-side tab buttons.
    ' ---------------------------------------------------------

    ' Public method to select a specific tab
    Public Sub SelectTab(tabName As String)
        ' ToLower makes the match case-insensitive, so "Audio" works too, and an unknown name
        ' leaves the current panel and tab unchanged.
        Select Case tabName.ToLower()
            Case "audio"
                ShowPanel(pnlAudio)
                SetActiveTab(btnTabAudio)
            Case "ringtone"
                ShowPanel(pnlRingtone)
                SetActiveTab(btnTabRingtone)
            Case "recording"
                ShowPanel(pnlRecording)
                SetActiveTab(btnTabRecording)
        End Select
    End Sub

    ' ---------------------------------------------------------
    ' PUBLIC PROPERTIES
    ' Let other forms set initial values via the properties
    ' before calling ShowDialog().
    ' ---------------------------------------------------------

    Public Property RingtonePath As String
        Get
            Return _ringtonePath
        End Get
        Set(value As String)
            _ringtonePath = value
            ' An empty or Nothing path shows "Default". Otherwise only the file name is shown, so
            ' "C:\Tones\ring.mp3" displays "ring.mp3" while the full path stays in the field.
            If String.IsNullOrEmpty(value) Then
                txtRingtonePath.Text = "Default"
            Else
                txtRingtonePath.Text = Path.GetFileName(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter clamps to 0..100, so 150 becomes 100 and -5 becomes 0. The getter reads the
    ''' slider live.
    ''' </summary>
    Public Property Volume As Integer
        Get
            Return trkVolume.Value
        End Get
        Set(value As Integer)
            ' Clamp value between 0 and 100
            trkVolume.Value = Math.Max(0, Math.Min(100, value))
        End Set
    End Property

    Public Property RecordingRetentionDays As Integer
        Get
            Return CInt(nudRecordingRetentionDays.Value)
        End Get
        Set(value As Integer)
            nudRecordingRetentionDays.Value = NormalizeRetentionDays(value)
        End Set
    End Property

    Public Property CallHistoryRetentionDays As Integer
        Get
            Return CInt(nudHistoryRetentionDays.Value)
        End Get
        Set(value As Integer)
            nudHistoryRetentionDays.Value = NormalizeRetentionDays(value)
        End Set
    End Property

    ''' <summary>
    ''' Clamps to AppSettings.MinRetentionDays..365, so 1000 becomes 365 and values below the
    ''' minimum are raised to it. It returns Decimal because the up-down controls hold Decimal
    ''' values.
    ''' </summary>
    Private Shared Function NormalizeRetentionDays(value As Integer) As Decimal
        Dim normalizedValue = Math.Max(AppSettings.MinRetentionDays, Math.Min(365, value))
        Return CDec(normalizedValue)
    End Function

    ' ---------------------------------------------------------
    ' CONSTRUCTOR
    ' Initializes the form and loads available audio devices.
    ' ---------------------------------------------------------
    Public Sub New()
        InitializeComponent()
        ' Runs in the constructor so both lists are filled before a caller uses SetMicrophoneIndex
        ' or SetSpeakerIndex ahead of showing the form.
        LoadAudioDevices()
    End Sub

    Private Sub LoadAudioDevices()
        ' Any failure while enumerating devices is swallowed, which leaves only the items added
        ' before it.
        Try
            ' Clear existing items
            cmbMicrophones.Items.Clear()
            cmbSpeakers.Items.Clear()

            ' With no devices, the last index is -1, so the loop is skipped and the list stays
            ' empty with no selection.
            Dim lastDeviceIndex = WaveIn.DeviceCount - 1
            ' Load Microphones (WaveIn)
            For i As Integer = 0 To lastDeviceIndex
                Dim caps = WaveIn.GetCapabilities(i)
                ' Each microphone entry carries its WaveIn device number, and the combo box shows
                ' the product name through ToString.
                cmbMicrophones.Items.Add(New AudioDeviceItem(i, caps.ProductName))
            Next

            ' Select first microphone if available
            If cmbMicrophones.Items.Count > 0 Then
                cmbMicrophones.SelectedIndex = 0
            End If

            lastDeviceIndex = WaveOut.DeviceCount - 1
            ' Load Speakers (WaveOut)
            For i As Integer = 0 To lastDeviceIndex
                Dim caps = WaveOut.GetCapabilities(i)
                ' Speakers are stored as plain names, so their list position is the only link to
                ' the WaveOut device number. Both GetSelectedSpeakerIndex and the preview player
                ' rely on this.
                cmbSpeakers.Items.Add(caps.ProductName)
            Next

            ' Select first speaker if available
            If cmbSpeakers.Items.Count > 0 Then
                cmbSpeakers.SelectedIndex = 0
            End If

        Catch ex As Exception
            ' Handle exceptions silently
        End Try
    End Sub

    Public Sub SetMicrophoneIndex(index As Integer)
        ' Matches on the stored device number first. The position fallback below is only reached
        ' when no entry carries that number.
        For i As Integer = 0 To cmbMicrophones.Items.Count - 1
            Dim deviceItem = TryCast(cmbMicrophones.Items(i), AudioDeviceItem)
            If deviceItem IsNot Nothing AndAlso deviceItem.DeviceIndex = index Then
                cmbMicrophones.SelectedIndex = i
                Return
            End If
        Next

        If index >= 0 AndAlso index < cmbMicrophones.Items.Count Then
            cmbMicrophones.SelectedIndex = index
        End If
    End Sub

    Public Sub SetSpeakerIndex(index As Integer)
        ' Out-of-range indexes are ignored, which keeps the first speaker selected by
        ' LoadAudioDevices.
        If index >= 0 AndAlso index < cmbSpeakers.Items.Count Then
            cmbSpeakers.SelectedIndex = index
        End If
    End Sub

    Private Sub btnTabAudio_Click(sender As Object, e As EventArgs) Handles btnTabAudio.Click
        ShowPanel(pnlAudio)
        SetActiveTab(btnTabAudio)
    End Sub

    Private Sub btnTabRingtone_Click(sender As Object, e As EventArgs) Handles btnTabRingtone.Click
        ShowPanel(pnlRingtone)
        SetActiveTab(btnTabRingtone)
    End Sub

    Private Sub btnTabRecording_Click(sender As Object, e As EventArgs) Handles btnTabRecording.Click
        ShowPanel(pnlRecording)
        SetActiveTab(btnTabRecording)
    End Sub

    ''' <summary>
    ''' Hides all content panels, then shows only the requested one.
    ''' </summary>
    Private Sub ShowPanel(panel As Panel)
        ' Hiding all three panels first ensures only the requested one is visible, whichever was
        ' shown before.
        pnlAudio.Visible = False
        pnlRingtone.Visible = False
        pnlRecording.Visible = False
        panel.Visible = True
    End Sub

    ''' <summary>
    ''' Highlights the active tab button and dims the others.
    ''' </summary>
    Private Sub SetActiveTab(activeBtn As Button)
        Dim tabs As Button() = {btnTabAudio, btnTabRingtone, btnTabRecording}
        ' Every button is reset to regular weight before the chosen one is made bold and white.
        ' Each call creates new Font objects.
        For Each tBtn In tabs
            tBtn.BackColor = AppTheme.BluePrimary
            tBtn.Font = New Font("Segoe UI", 11, FontStyle.Regular)
            tBtn.ForeColor = Color.WhiteSmoke
        Next
        activeBtn.BackColor = AppTheme.BluePrimary
        activeBtn.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        activeBtn.ForeColor = Color.White
    End Sub

    ' ---------------------------------------------------------
    ' RINGTONE SELECTION
    ' ---------------------------------------------------------

    Private Sub btnSelectRingtone_Click(sender As Object, e As EventArgs) Handles btnSelectRingtone.Click
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Audio Files|*.wav;*.mp3"
            ofd.Title = "Select Ringtone"
            If ofd.ShowDialog() = DialogResult.OK Then
                _ringtonePath = ofd.FileName
                txtRingtonePath.Text = Path.GetFileName(_ringtonePath)
                RaiseEvent RingtoneChanged(_ringtonePath)
            End If
        End Using
    End Sub

    Private Sub btnPlayRingtone_Click(sender As Object, e As EventArgs) Handles btnPlayRingtone.Click
        Try
            StopRingtonePreview()

            ' This also catches a path that was set through RingtonePath but no longer exists on
            ' disk.
            If String.IsNullOrEmpty(_ringtonePath) OrElse Not File.Exists(_ringtonePath) Then
                MessageBox.Show("No ringtone selected.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The reader opens the file chosen in btnSelectRingtone_Click or passed through
            ' RingtonePath.
            _ringtoneReader = New AudioFileReader(_ringtonePath)
            _ringtonePlayer = New WaveOutEvent()
            ' The speaker list position is used directly as the WaveOut device number, which holds
            ' because speakers were added in device order.
            _ringtonePlayer.DeviceNumber = cmbSpeakers.SelectedIndex

            ' Play returns while audio continues in the background, which is why the reader and
            ' player live in fields rather than a Using block.
            _ringtonePlayer.Init(_ringtoneReader)
            _ringtonePlayer.Play()
        Catch ex As Exception
            MessageBox.Show("Error playing ringtone: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnStopRingtone_Click(sender As Object, e As EventArgs) Handles btnStopRingtone.Click
        StopRingtonePreview()
    End Sub

    Private Sub StopRingtonePreview()
        Try
            ' The player is stopped and disposed before the reader it pulls audio from. Resetting
            ' both to Nothing makes repeat calls harmless, and any error during disposal is
            ' swallowed.
            If _ringtonePlayer IsNot Nothing Then
                _ringtonePlayer.Stop()
                _ringtonePlayer.Dispose()
                _ringtonePlayer = Nothing
            End If
            If _ringtoneReader IsNot Nothing Then
                _ringtoneReader.Dispose()
                _ringtoneReader = Nothing
            End If
        Catch
        End Try
    End Sub

    ' ---------------------------------------------------------
    ' AUDIO TEST & VOLUME
    ' ---------------------------------------------------------

    Private Sub btnTestAudio_Click(sender As Object, e As EventArgs) Handles btnTestAudio.Click
        ' Only the device choice is reported here, and volume, ringtone and retention wait for
        ' Save.
        RaiseEvent AudioDeviceChanged(GetSelectedMicrophoneIndex(), GetSelectedSpeakerIndex())
        MessageBox.Show("Audio devices updated.", "Audio Test", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub trkVolume_Scroll(sender As Object, e As EventArgs) Handles trkVolume.Scroll
        RaiseEvent VolumeChanged(trkVolume.Value)
    End Sub

    ' ---------------------------------------------------------
    ' SAVE / CANCEL
    ' ---------------------------------------------------------

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' All five events are raised in this fixed order with the current control values, whether
        ' or not anything changed, before the form closes with OK.
        RaiseEvent AudioDeviceChanged(GetSelectedMicrophoneIndex(), GetSelectedSpeakerIndex())
        RaiseEvent VolumeChanged(trkVolume.Value)
        RaiseEvent RingtoneChanged(_ringtonePath)
        RaiseEvent RecordingRetentionChanged(CInt(nudRecordingRetentionDays.Value))
        RaiseEvent CallHistoryRetentionChanged(CInt(nudHistoryRetentionDays.Value))
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cancel raises no events, but an earlier RingtoneChanged or VolumeChanged has already
        ' reached subscribers.
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub SettingsForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Runs on every close path, including the window's close box, so a preview does not keep
        ' playing after the form is gone.
        StopRingtonePreview()
    End Sub

    Private Function GetSelectedMicrophoneIndex() As Integer
        ' Returns the stored WaveIn number when the entry is an AudioDeviceItem. Otherwise it
        ' falls back to the list position, which is -1 when nothing is selected.
        Dim selectedDevice = TryCast(cmbMicrophones.SelectedItem, AudioDeviceItem)
        If selectedDevice IsNot Nothing Then
            Return selectedDevice.DeviceIndex
        End If

        Return cmbMicrophones.SelectedIndex
    End Function

    Private Function GetSelectedSpeakerIndex() As Integer
        ' The list position is the WaveOut device number, and it is -1 when the list is empty.
        Return cmbSpeakers.SelectedIndex
    End Function

    ''' <summary>
    ''' Pairs a device number with its display name, so the microphone list can show names while
    ''' callers receive numbers.
    ''' </summary>
    Private Class AudioDeviceItem
        Public ReadOnly Property DeviceIndex As Integer
        Private ReadOnly _displayName As String

        Public Sub New(index As Integer, displayName As String)
            Me.DeviceIndex = index
            _displayName = displayName
        End Sub

        Public Overrides Function ToString() As String
            Return _displayName
        End Function
    End Class

End Class
