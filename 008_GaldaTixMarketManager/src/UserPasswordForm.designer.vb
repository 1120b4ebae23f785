<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserPasswordForm
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.passwordTextBox = New System.Windows.Forms.TextBox
        Me.confirmPasswordTextBox = New System.Windows.Forms.TextBox
        Me.userNameLabel = New System.Windows.Forms.Label
        Me.okButton = New System.Windows.Forms.Button
        Me.cancelEditButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(183, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Введите пароль для пользователя"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 61)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(130, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Подтверждение пароля:"
        '
        'passwordTextBox
        '
        Me.passwordTextBox.Location = New System.Drawing.Point(15, 38)
        Me.passwordTextBox.Name = "passwordTextBox"
        Me.passwordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.passwordTextBox.Size = New System.Drawing.Size(180, 20)
        Me.passwordTextBox.TabIndex = 0
        Me.passwordTextBox.UseSystemPasswordChar = True
        '
        'confirmPasswordTextBox
        '
        Me.confirmPasswordTextBox.Location = New System.Drawing.Point(15, 77)
        Me.confirmPasswordTextBox.Name = "confirmPasswordTextBox"
        Me.confirmPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.confirmPasswordTextBox.Size = New System.Drawing.Size(180, 20)
        Me.confirmPasswordTextBox.TabIndex = 1
        Me.confirmPasswordTextBox.UseSystemPasswordChar = True
        '
        'userNameLabel
        '
        Me.userNameLabel.AutoSize = True
        Me.userNameLabel.Location = New System.Drawing.Point(12, 22)
        Me.userNameLabel.Name = "userNameLabel"
        Me.userNameLabel.Size = New System.Drawing.Size(38, 13)
        Me.userNameLabel.TabIndex = 0
        Me.userNameLabel.Text = "XXXX:"
        '
        'okButton
        '
        Me.okButton.BackColor = System.Drawing.SystemColors.Control
        Me.okButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.okButton.Location = New System.Drawing.Point(25, 107)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(75, 23)
        Me.okButton.TabIndex = 2
        Me.okButton.Text = "ОК"
        Me.okButton.UseVisualStyleBackColor = True
        '
        'cancelEditButton
        '
        Me.cancelEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelEditButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cancelEditButton.Location = New System.Drawing.Point(106, 107)
        Me.cancelEditButton.Name = "cancelEditButton"
        Me.cancelEditButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelEditButton.TabIndex = 3
        Me.cancelEditButton.Text = "Отмена"
        Me.cancelEditButton.UseVisualStyleBackColor = True
        '
        'UserPasswordForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.CancelButton = Me.cancelEditButton
        Me.ClientSize = New System.Drawing.Size(210, 143)
        Me.Controls.Add(Me.cancelEditButton)
        Me.Controls.Add(Me.okButton)
        Me.Controls.Add(Me.confirmPasswordTextBox)
        Me.Controls.Add(Me.passwordTextBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.userNameLabel)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserPasswordForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Введите пароль"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents userNameLabel As System.Windows.Forms.Label
    Friend WithEvents okButton As System.Windows.Forms.Button
    Friend WithEvents cancelEditButton As System.Windows.Forms.Button
    Private WithEvents passwordTextBox As System.Windows.Forms.TextBox
    Private WithEvents confirmPasswordTextBox As System.Windows.Forms.TextBox
End Class
