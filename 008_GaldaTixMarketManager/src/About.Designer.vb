<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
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
        Me.aboutTextBox = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.wwwLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.emailLinkLabel = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'aboutTextBox
        '
        Me.aboutTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.aboutTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.aboutTextBox.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.aboutTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.aboutTextBox.Location = New System.Drawing.Point(12, 12)
        Me.aboutTextBox.Multiline = True
        Me.aboutTextBox.Name = "aboutTextBox"
        Me.aboutTextBox.ReadOnly = True
        Me.aboutTextBox.ShortcutsEnabled = False
        Me.aboutTextBox.Size = New System.Drawing.Size(397, 150)
        Me.aboutTextBox.TabIndex = 0
        Me.aboutTextBox.TabStop = False
        Me.aboutTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(173, 219)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'wwwLinkLabel
        '
        Me.wwwLinkLabel.AutoSize = True
        Me.wwwLinkLabel.Location = New System.Drawing.Point(171, 169)
        Me.wwwLinkLabel.Name = "wwwLinkLabel"
        Me.wwwLinkLabel.Size = New System.Drawing.Size(78, 13)
        Me.wwwLinkLabel.TabIndex = 2
        Me.wwwLinkLabel.TabStop = True
        Me.wwwLinkLabel.Text = "www.vendor.example"
        '
        'emailLinkLabel
        '
        Me.emailLinkLabel.AutoSize = True
        Me.emailLinkLabel.Location = New System.Drawing.Point(163, 187)
        Me.emailLinkLabel.Name = "emailLinkLabel"
        Me.emailLinkLabel.Size = New System.Drawing.Size(94, 13)
        Me.emailLinkLabel.TabIndex = 2
        Me.emailLinkLabel.TabStop = True
        Me.emailLinkLabel.Text = "sales@vendor.example"
        '
        'About
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(421, 252)
        Me.Controls.Add(Me.emailLinkLabel)
        Me.Controls.Add(Me.wwwLinkLabel)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.aboutTextBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "О программе Маркет Менеджер"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents aboutTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents wwwLinkLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents emailLinkLabel As System.Windows.Forms.LinkLabel
End Class
