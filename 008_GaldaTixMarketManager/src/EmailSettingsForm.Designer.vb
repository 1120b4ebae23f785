<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EmailSettingsForm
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
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.emailSslEnabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.emailSmtpPortUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.emailLoginTextBox = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.emailSmtpServerTextBox = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.emailPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.emailSenderAddressTextBox = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.emailAddressTextBox = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        CType(Me.emailSmtpPortUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.BackColor = System.Drawing.SystemColors.Control
        Me.btnOk.Location = New System.Drawing.Point(96, 289)
        Me.btnOk.Margin = New System.Windows.Forms.Padding(6)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 2
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(183, 289)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(6)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Отмена"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.emailSslEnabledCheckBox)
        Me.GroupBox1.Controls.Add(Me.emailSmtpPortUpDown)
        Me.GroupBox1.Controls.Add(Me.Label24)
        Me.GroupBox1.Controls.Add(Me.emailLoginTextBox)
        Me.GroupBox1.Controls.Add(Me.Label23)
        Me.GroupBox1.Controls.Add(Me.Label22)
        Me.GroupBox1.Controls.Add(Me.emailSmtpServerTextBox)
        Me.GroupBox1.Controls.Add(Me.Label19)
        Me.GroupBox1.Controls.Add(Me.Label20)
        Me.GroupBox1.Controls.Add(Me.emailPasswordTextBox)
        Me.GroupBox1.Controls.Add(Me.emailSenderAddressTextBox)
        Me.GroupBox1.Location = New System.Drawing.Point(1, 52)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(267, 223)
        Me.GroupBox1.TabIndex = 43
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "E-Mail ящик отправителя"
        '
        'emailSslEnabledCheckBox
        '
        Me.emailSslEnabledCheckBox.AutoSize = True
        Me.emailSslEnabledCheckBox.Location = New System.Drawing.Point(15, 199)
        Me.emailSslEnabledCheckBox.Name = "emailSslEnabledCheckBox"
        Me.emailSslEnabledCheckBox.Size = New System.Drawing.Size(93, 17)
        Me.emailSslEnabledCheckBox.TabIndex = 50
        Me.emailSslEnabledCheckBox.Text = "SSL Включен"
        Me.emailSslEnabledCheckBox.UseVisualStyleBackColor = True
        '
        'emailSmtpPortUpDown
        '
        Me.emailSmtpPortUpDown.Location = New System.Drawing.Point(196, 85)
        Me.emailSmtpPortUpDown.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.emailSmtpPortUpDown.Name = "emailSmtpPortUpDown"
        Me.emailSmtpPortUpDown.Size = New System.Drawing.Size(61, 20)
        Me.emailSmtpPortUpDown.TabIndex = 49
        Me.emailSmtpPortUpDown.Value = New Decimal(New Integer() {25, 0, 0, 0})
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(12, 112)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(38, 13)
        Me.Label24.TabIndex = 48
        Me.Label24.Text = "Логин"
        '
        'emailLoginTextBox
        '
        Me.emailLoginTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.emailLoginTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.emailLoginTextBox.Location = New System.Drawing.Point(15, 129)
        Me.emailLoginTextBox.Name = "emailLoginTextBox"
        Me.emailLoginTextBox.Size = New System.Drawing.Size(242, 20)
        Me.emailLoginTextBox.TabIndex = 47
        Me.emailLoginTextBox.Tag = "9"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(193, 68)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(32, 13)
        Me.Label23.TabIndex = 46
        Me.Label23.Text = "Порт"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(12, 68)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(76, 13)
        Me.Label22.TabIndex = 44
        Me.Label22.Text = "SMTP сервер"
        '
        'emailSmtpServerTextBox
        '
        Me.emailSmtpServerTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.emailSmtpServerTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.emailSmtpServerTextBox.Location = New System.Drawing.Point(15, 85)
        Me.emailSmtpServerTextBox.Name = "emailSmtpServerTextBox"
        Me.emailSmtpServerTextBox.Size = New System.Drawing.Size(175, 20)
        Me.emailSmtpServerTextBox.TabIndex = 43
        Me.emailSmtpServerTextBox.Tag = "9"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(12, 154)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(45, 13)
        Me.Label19.TabIndex = 42
        Me.Label19.Text = "Пароль"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(12, 23)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(38, 13)
        Me.Label20.TabIndex = 41
        Me.Label20.Text = "Адрес"
        '
        'emailPasswordTextBox
        '
        Me.emailPasswordTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.emailPasswordTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.emailPasswordTextBox.Location = New System.Drawing.Point(15, 171)
        Me.emailPasswordTextBox.Name = "emailPasswordTextBox"
        Me.emailPasswordTextBox.Size = New System.Drawing.Size(242, 20)
        Me.emailPasswordTextBox.TabIndex = 40
        Me.emailPasswordTextBox.Tag = "9"
        Me.emailPasswordTextBox.Text = "password"
        Me.emailPasswordTextBox.UseSystemPasswordChar = True
        '
        'emailSenderAddressTextBox
        '
        Me.emailSenderAddressTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.emailSenderAddressTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.emailSenderAddressTextBox.Location = New System.Drawing.Point(15, 40)
        Me.emailSenderAddressTextBox.Name = "emailSenderAddressTextBox"
        Me.emailSenderAddressTextBox.Size = New System.Drawing.Size(242, 20)
        Me.emailSenderAddressTextBox.TabIndex = 39
        Me.emailSenderAddressTextBox.Tag = "9"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(9, 9)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(137, 13)
        Me.Label21.TabIndex = 45
        Me.Label21.Text = "E-Mail ящик для отправки"
        '
        'emailAddressTextBox
        '
        Me.emailAddressTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.emailAddressTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.emailAddressTextBox.Location = New System.Drawing.Point(16, 25)
        Me.emailAddressTextBox.Name = "emailAddressTextBox"
        Me.emailAddressTextBox.Size = New System.Drawing.Size(242, 20)
        Me.emailAddressTextBox.TabIndex = 44
        Me.emailAddressTextBox.Tag = "9"
        '
        'EmailSettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(274, 327)
        Me.Controls.Add(Me.Label21)
        Me.Controls.Add(Me.emailAddressTextBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConfirmPasswordForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.emailSmtpPortUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents emailSslEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents emailSmtpPortUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents emailLoginTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents emailSmtpServerTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents emailPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents emailSenderAddressTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents emailAddressTextBox As System.Windows.Forms.TextBox
End Class
