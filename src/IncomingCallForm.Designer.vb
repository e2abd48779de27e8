<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class IncomingCallForm
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Обязательно для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblTitle As Label
    Friend WithEvents lblCaller As Label
    Friend WithEvents btnAnswer As Button
    Friend WithEvents btnReject As Button
    Friend WithEvents tmrBlink As Timer
    Friend WithEvents tmrCancelCheck As Timer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        lblTitle = New Label()
        lblCaller = New Label()
        btnAnswer = New Button()
        btnReject = New Button()
        tmrBlink = New Timer(components)
        tmrCancelCheck = New Timer(components)
        SuspendLayout()
        ' 
        ' lblTitle
        ' 
        lblTitle.AutoSize = False
        lblTitle.Dock = DockStyle.Top
        lblTitle.Font = New Font("Segoe UI", 18F, FontStyle.Bold, GraphicsUnit.Point)
        lblTitle.ForeColor = Color.White
        lblTitle.Location = New Point(0, 20)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(400, 50)
        lblTitle.TabIndex = 0
        lblTitle.Text = "INCOMING CALL"
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lblCaller
        ' 
        lblCaller.Font = New Font("Segoe UI", 24F, FontStyle.Regular, GraphicsUnit.Point)
        lblCaller.ForeColor = Color.White
        lblCaller.Location = New Point(10, 80)
        lblCaller.Name = "lblCaller"
        lblCaller.Size = New Size(380, 60)
        lblCaller.TabIndex = 1
        lblCaller.Text = "Unknown"
        lblCaller.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' btnAnswer
        ' 
        btnAnswer.BackColor = Color.FromArgb(CByte(46), CByte(204), CByte(113))
        btnAnswer.FlatStyle = FlatStyle.Flat
        btnAnswer.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        btnAnswer.ForeColor = Color.White
        btnAnswer.Location = New Point(30, 180)
        btnAnswer.Name = "btnAnswer"
        btnAnswer.Size = New Size(150, 60)
        btnAnswer.TabIndex = 2
        btnAnswer.Text = "ANSWER"
        btnAnswer.UseVisualStyleBackColor = False
        ' 
        ' btnReject
        ' 
        btnReject.BackColor = Color.FromArgb(CByte(231), CByte(76), CByte(60))
        btnReject.FlatStyle = FlatStyle.Flat
        btnReject.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        btnReject.ForeColor = Color.White
        btnReject.Location = New Point(220, 180)
        btnReject.Name = "btnReject"
        btnReject.Size = New Size(150, 60)
        btnReject.TabIndex = 3
        btnReject.Text = "DECLINE"
        btnReject.UseVisualStyleBackColor = False
        ' 
        ' tmrBlink
        ' 
        tmrBlink.Interval = 800
        ' 
        ' tmrCancelCheck
        ' 
        tmrCancelCheck.Interval = 100
        ' 
        ' IncomingCallForm
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(47), CByte(79), CByte(79))
        ClientSize = New Size(400, 280)
        ControlBox = False
        Controls.Add(btnReject)
        Controls.Add(btnAnswer)
        Controls.Add(lblCaller)
        Controls.Add(lblTitle)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "IncomingCallForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Incoming Call"
        TopMost = True
        ResumeLayout(False)
    End Sub

End Class
