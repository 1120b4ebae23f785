<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EventEntryPropertiesForm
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
        Me.Label1 = New System.Windows.Forms.Label
        Me.dateTextBox = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.timeTextBox = New System.Windows.Forms.TextBox
        Me.sourceTextBox = New System.Windows.Forms.TextBox
        Me.eventTypeTextBox = New System.Windows.Forms.TextBox
        Me.upButton = New System.Windows.Forms.Button
        Me.downButton = New System.Windows.Forms.Button
        Me.copyButton = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.messageTextBox = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(36, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Дата:"
        '
        'dateTextBox
        '
        Me.dateTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.dateTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dateTextBox.Location = New System.Drawing.Point(80, 12)
        Me.dateTextBox.Name = "dateTextBox"
        Me.dateTextBox.ReadOnly = True
        Me.dateTextBox.Size = New System.Drawing.Size(50, 13)
        Me.dateTextBox.TabIndex = 0
        Me.dateTextBox.Text = "31.12.09"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 31)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(43, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Время:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(29, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Тип:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 69)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(58, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Источник:"
        '
        'timeTextBox
        '
        Me.timeTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.timeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.timeTextBox.Location = New System.Drawing.Point(80, 31)
        Me.timeTextBox.Name = "timeTextBox"
        Me.timeTextBox.ReadOnly = True
        Me.timeTextBox.Size = New System.Drawing.Size(50, 13)
        Me.timeTextBox.TabIndex = 1
        Me.timeTextBox.Text = "23:59.59"
        '
        'sourceTextBox
        '
        Me.sourceTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.sourceTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.sourceTextBox.Location = New System.Drawing.Point(80, 69)
        Me.sourceTextBox.Name = "sourceTextBox"
        Me.sourceTextBox.ReadOnly = True
        Me.sourceTextBox.Size = New System.Drawing.Size(138, 13)
        Me.sourceTextBox.TabIndex = 3
        Me.sourceTextBox.Text = "Предупреждение"
        '
        'eventTypeTextBox
        '
        Me.eventTypeTextBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.eventTypeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.eventTypeTextBox.Location = New System.Drawing.Point(80, 50)
        Me.eventTypeTextBox.Name = "eventTypeTextBox"
        Me.eventTypeTextBox.ReadOnly = True
        Me.eventTypeTextBox.Size = New System.Drawing.Size(95, 13)
        Me.eventTypeTextBox.TabIndex = 2
        Me.eventTypeTextBox.Text = "Предупреждение"
        '
        'upButton
        '
        Me.upButton.BackColor = System.Drawing.SystemColors.Control
        Me.upButton.BackgroundImage = My.Resources.Resources.Arrow_Up_Black
        Me.upButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.upButton.Location = New System.Drawing.Point(258, 12)
        Me.upButton.Name = "upButton"
        Me.upButton.Size = New System.Drawing.Size(44, 23)
        Me.upButton.TabIndex = 5
        Me.upButton.UseVisualStyleBackColor = True
        '
        'downButton
        '
        Me.downButton.BackColor = System.Drawing.SystemColors.Control
        Me.downButton.BackgroundImage = My.Resources.Resources.Arrow_Down_Black
        Me.downButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.downButton.Location = New System.Drawing.Point(258, 41)
        Me.downButton.Name = "downButton"
        Me.downButton.Size = New System.Drawing.Size(44, 23)
        Me.downButton.TabIndex = 6
        Me.downButton.UseVisualStyleBackColor = True
        '
        'copyButton
        '
        Me.copyButton.BackColor = System.Drawing.SystemColors.Control
        Me.copyButton.BackgroundImage = My.Resources.Resources.copy
        Me.copyButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.copyButton.Location = New System.Drawing.Point(258, 70)
        Me.copyButton.Name = "copyButton"
        Me.copyButton.Size = New System.Drawing.Size(44, 23)
        Me.copyButton.TabIndex = 7
        Me.copyButton.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 88)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Описание:"
        '
        'messageTextBox
        '
        Me.messageTextBox.Location = New System.Drawing.Point(12, 107)
        Me.messageTextBox.Multiline = True
        Me.messageTextBox.Name = "messageTextBox"
        Me.messageTextBox.ReadOnly = True
        Me.messageTextBox.Size = New System.Drawing.Size(290, 157)
        Me.messageTextBox.TabIndex = 4
        '
        'EventEntryPropertiesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(314, 276)
        Me.Controls.Add(Me.messageTextBox)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.copyButton)
        Me.Controls.Add(Me.downButton)
        Me.Controls.Add(Me.upButton)
        Me.Controls.Add(Me.eventTypeTextBox)
        Me.Controls.Add(Me.sourceTextBox)
        Me.Controls.Add(Me.timeTextBox)
        Me.Controls.Add(Me.dateTextBox)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "EventEntryPropertiesForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Свойства: Событие"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dateTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents timeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents sourceTextBox As System.Windows.Forms.TextBox
    Friend WithEvents eventTypeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents upButton As System.Windows.Forms.Button
    Friend WithEvents downButton As System.Windows.Forms.Button
    Friend WithEvents copyButton As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents messageTextBox As System.Windows.Forms.TextBox
End Class
