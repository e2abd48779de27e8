''' <summary>
''' Modal dialog that collects a contact's name and up to three phone numbers, prefilling the boxes
''' from the constructor's optional arguments. The constructor sets the window style, builds the
''' controls through InitializeLayout, and only then copies arguments in, so the text boxes are
''' already configured when they receive text. Save runs OnSaveClick, which sets DialogResult.OK
''' only when a name and at least one number are present. Cancel closes the dialog through its own
''' DialogResult. After ShowDialog returns OK, callers read the four values through the read-only
''' properties.
''' </summary>
Public Class ContactEditForm
    Inherits Form

    Private ReadOnly _txtName As New TextBox()
    Private ReadOnly _txtMobile As New TextBox()
    Private ReadOnly _txtWork As New TextBox()
    Private ReadOnly _txtInternal As New TextBox()
    Private ReadOnly _btnSave As New Button()
    Private ReadOnly _btnCancel As New Button()

    ''' <summary>
    ''' Each property trims on read, so spaces typed around a value never reach the caller, and a
    ''' box holding only spaces yields an empty string.
    ''' </summary>
    Public ReadOnly Property ContactName As String
        Get
            Return _txtName.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property MobileNumber As String
        Get
            Return _txtMobile.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property WorkNumber As String
        Get
            Return _txtWork.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property InternalNumber As String
        Get
            Return _txtInternal.Text.Trim()
        End Get
    End Property

    Public Sub New(Optional name As String = "",
                   Optional mobile As String = "",
                   Optional work As String = "",
                   Optional internalNum As String = "")

        Text = "Контактные данные"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(420, 360)
        BackColor = Color.FromArgb(245, 245, 245)

        InitializeLayout()

        ' Blank or whitespace-only arguments are skipped, so the default empty string leaves the
        ' box untouched. A value such as " 123 " is stored untrimmed and is trimmed only when read
        ' back.
        If Not String.IsNullOrWhiteSpace(name) Then _txtName.Text = name
        If Not String.IsNullOrWhiteSpace(mobile) Then _txtMobile.Text = mobile
        If Not String.IsNullOrWhiteSpace(work) Then _txtWork.Text = work
        If Not String.IsNullOrWhiteSpace(internalNum) Then _txtInternal.Text = internalNum
    End Sub

    ''' <summary>
    ''' Places four label and text box rows 46 pixels apart (y = 24, 70, 116, 162), with labels at
    ''' x=24 and inputs at x=150, then puts the two buttons side by side at y=300.
    ''' </summary>
    Private Sub InitializeLayout()
        Dim labelColor As Color = Color.FromArgb(60, 60, 60)
        Dim labelFont As New Font("Segoe UI", 9.0F, FontStyle.Regular)
        Dim inputFont As New Font("Segoe UI", 9.5F, FontStyle.Regular)

        Dim lblName As New Label() With {
            .Text = "Имя *",
            .ForeColor = labelColor,
            .Font = labelFont,
            .AutoSize = True,
            .Location = New Point(24, 24)
        }
        _txtName.Font = inputFont
        _txtName.Location = New Point(150, 22)
        _txtName.Size = New Size(230, 24)

        Dim lblMobile As New Label() With {
            .Text = "Мобильный",
            .ForeColor = labelColor,
            .Font = labelFont,
            .AutoSize = True,
            .Location = New Point(24, 70)
        }
        _txtMobile.Font = inputFont
        _txtMobile.Location = New Point(150, 68)
        _txtMobile.Size = New Size(230, 24)

        Dim lblWork As New Label() With {
            .Text = "Рабочий",
            .ForeColor = labelColor,
            .Font = labelFont,
            .AutoSize = True,
            .Location = New Point(24, 116)
        }
        _txtWork.Font = inputFont
        _txtWork.Location = New Point(150, 114)
        _txtWork.Size = New Size(230, 24)

        Dim lblInternal As New Label() With {
            .Text = "Внутренний",
            .ForeColor = labelColor,
            .Font = labelFont,
            .AutoSize = True,
            .Location = New Point(24, 162)
        }
        _txtInternal.Font = inputFont
        _txtInternal.Location = New Point(150, 160)
        _txtInternal.Size = New Size(230, 24)

        _btnSave.Text = "Сохранить"
        _btnSave.Size = New Size(120, 32)
        _btnSave.Location = New Point(92, 300)
        _btnSave.BackColor = Color.White
        _btnSave.FlatStyle = FlatStyle.Flat
        _btnSave.FlatAppearance.BorderColor = AppTheme.BorderLight
        ' Save has no DialogResult of its own, so pressing it, or Enter as the AcceptButton,
        ' closes the form only if OnSaveClick passes validation.
        AddHandler _btnSave.Click, AddressOf OnSaveClick

        _btnCancel.Text = "Отмена"
        _btnCancel.Size = New Size(120, 32)
        _btnCancel.Location = New Point(220, 300)
        _btnCancel.BackColor = Color.White
        _btnCancel.FlatStyle = FlatStyle.Flat
        _btnCancel.FlatAppearance.BorderColor = AppTheme.BorderLight
        ' Setting DialogResult on Cancel closes the modal dialog without any handler, and as the
        ' CancelButton it also answers Escape.
        _btnCancel.DialogResult = DialogResult.Cancel

        Me.AcceptButton = _btnSave
        Me.CancelButton = _btnCancel

        Controls.Add(lblName)
        Controls.Add(_txtName)
        Controls.Add(lblMobile)
        Controls.Add(_txtMobile)
        Controls.Add(lblWork)
        Controls.Add(_txtWork)
        Controls.Add(lblInternal)
        Controls.Add(_txtInternal)
        Controls.Add(_btnSave)
        Controls.Add(_btnCancel)
    End Sub

    ''' <summary>
    ''' Validation checks the raw text with IsNullOrWhiteSpace, matching the trimmed properties, so
    ''' a name made only of spaces is rejected. The numbers are checked as a group, so one filled
    ''' field is enough: for example, only Internal set passes.
    ''' </summary>
    Private Sub OnSaveClick(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(_txtName.Text) Then
            MessageBox.Show("Введите имя контакта.", "Контакт", MessageBoxButtons.OK, MessageBoxIcon.Information)
            _txtName.Focus()
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(_txtMobile.Text) AndAlso
           String.IsNullOrWhiteSpace(_txtWork.Text) AndAlso
           String.IsNullOrWhiteSpace(_txtInternal.Text) Then
            MessageBox.Show("Введите хотя бы один номер.", "Контакт", MessageBoxButtons.OK, MessageBoxIcon.Information)
            _txtMobile.Focus()
            Exit Sub
        End If

        ' ShowDialog returns this value to the caller, and Close then ends the dialog.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
