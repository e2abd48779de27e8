' Modal login dialog that collects server, username and password. Construction pre-fills the
' fields from current-user registry values under ChatRegistryPath. A login attempt with all three
' fields filled first writes those values back to the registry, then copies them to the public
' properties and closes with OK. The caller reads the properties once the dialog returns. Registry
' failures are swallowed in both directions, so the dialog still works without stored settings.
Imports OmniPhone.Chat

Public Partial Class ChatLoginForm
    Inherits Form

    Private Const ChatRegistryPath As String = "Software\OmniPhone\Chat"

    Public Property Server As String
    Public Property Username As String
    Public Property Password As String
    Public Property RememberCredentials As Boolean

    Private ReadOnly _blueColor As Color = AppTheme.BluePrimary

    Public Sub New()
        InitializeComponents()
        LoadSavedCredentials()
    End Sub

    ''' <summary>
    ''' The stored password is decrypted only when the Remember value is nonzero; otherwise the
    ''' password box stays empty even if an old value remains. Any exception, including a failed
    ''' decryption, silently skips all later assignments.
    ''' </summary>
    Private Sub LoadSavedCredentials()
        Try
            Dim savedServer = SettingsHelper.GetRegistryValue(ChatRegistryPath, "Server", "")
            Dim savedUsername = SettingsHelper.GetRegistryValue(ChatRegistryPath, "Username", "")
            Dim savedRemember = SettingsHelper.GetRegistryInt(ChatRegistryPath, "Remember", 0) <> 0
            Dim savedPassword = SettingsHelper.GetRegistryValue(ChatRegistryPath, "Password", "")
            Dim decryptedPassword = If(savedRemember, SettingsHelper.DecryptPassword(savedPassword), "")

            ' Only a nonblank server replaces whatever InitializeComponents put in the box, while
            ' the username is always overwritten, even with an empty string.
            If Not String.IsNullOrWhiteSpace(savedServer) Then
                txtServer.Text = savedServer
            End If
            txtUsername.Text = savedUsername
            txtPassword.Text = If(savedRemember, decryptedPassword, "")
            chkRemember.Checked = savedRemember
        Catch ex As Exception
            ' Ignore errors loading credentials
        End Try
    End Sub

    ''' <summary>
    ''' Saves the raw textbox contents, whereas the public properties receive trimmed server and
    ''' username values.
    ''' </summary>
    Private Sub SaveCredentials()
        Try
            SettingsHelper.SetRegistryValue(ChatRegistryPath, "Server", txtServer.Text)
            SettingsHelper.SetRegistryValue(ChatRegistryPath, "Username", txtUsername.Text)
            SettingsHelper.SetRegistryInt(ChatRegistryPath, "Remember", If(chkRemember.Checked, 1, 0))

            If chkRemember.Checked Then
                SettingsHelper.SetRegistryValue(ChatRegistryPath, "Password", SettingsHelper.EncryptPassword(txtPassword.Text))
            Else
                ' CreateSubKey opens or creates the key, and passing False to DeleteValue means a
                ' missing Password value does not throw, so unchecking works even on first run.
                Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ChatRegistryPath)
                    key.DeleteValue("Password", False)
                End Using
            End If
        Catch ex As Exception
            ' Ignore errors saving credentials
        End Try
    End Sub

    ''' <summary>
    ''' Fields are checked in the order server, username, password, stopping at the first blank one
    ''' (whitespace-only counts as blank) and focusing it.
    ''' </summary>
    Private Sub btnLogin_Click(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtServer.Text) Then
            ShowError("Введите адрес сервера")
            txtServer.Focus()
            Return
        End If

        If String.IsNullOrWhiteSpace(txtUsername.Text) Then
            ShowError("Введите логин")
            txtUsername.Focus()
            Return
        End If

        ' Credentials are saved only after all three checks pass, so a rejected attempt leaves
        ' stored values unchanged.
        If String.IsNullOrWhiteSpace(txtPassword.Text) Then
            ShowError("Введите пароль")
            txtPassword.Focus()
            Return
        End If

        ' Save credentials
        SaveCredentials()

        ' Set result values
        Server = txtServer.Text.Trim()
        Username = txtUsername.Text.Trim()
        ' The password is not trimmed, so leading or trailing spaces are kept.
        Password = txtPassword.Text
        RememberCredentials = chkRemember.Checked

        ' OK tells the caller the properties are filled; on Cancel they keep their defaults of
        ' Nothing and False.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Enter in the password box runs the same validation path as clicking the button.
    ''' </summary>
    Private Sub txtPassword_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            btnLogin.PerformClick()
        End If
    End Sub

    Private Sub ShowError(message As String)
        lblStatus.Text = message
        lblStatus.ForeColor = Color.Red
    End Sub

    ''' <summary>
    ''' Non-error messages show in green, while ShowError always uses red.
    ''' </summary>
    Public Sub ShowStatus(message As String, Optional isError As Boolean = False)
        lblStatus.Text = message
        lblStatus.ForeColor = If(isError, Color.Red, Color.Green)
    End Sub

    ''' <summary>
    ''' The cancel button is not disabled, so the user can still back out while the caption shows
    ''' the connecting text.
    ''' </summary>
    Public Sub SetLoginEnabled(enabled As Boolean)
        txtServer.Enabled = enabled
        txtUsername.Enabled = enabled
        txtPassword.Enabled = enabled
        btnLogin.Enabled = enabled
        chkRemember.Enabled = enabled
        btnLogin.Text = If(enabled, "Войти", "Подключение...")
    End Sub

End Class
