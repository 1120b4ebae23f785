<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServicePropertiesForm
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nameLabel = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.descriptionTextBox = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.serviceDllPathTextBox = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.startTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.firstFailureActionComboBox = New System.Windows.Forms.ComboBox()
        Me.secondFailureActionComboBox = New System.Windows.Forms.ComboBox()
        Me.nextFailureActionComboBox = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.resetFailureCounterDelayNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.restartDelayNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.serviceStateLabel = New System.Windows.Forms.Label()
        Me.startServiceButton = New System.Windows.Forms.Button()
        Me.stopServiceButton = New System.Windows.Forms.Button()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.changeConfigButton = New System.Windows.Forms.Button()
        Me.cancelChangesButton = New System.Windows.Forms.Button()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        CType(Me.resetFailureCounterDelayNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.restartDelayNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Имя службы:"
        '
        'nameLabel
        '
        Me.nameLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nameLabel.Location = New System.Drawing.Point(117, 9)
        Me.nameLabel.Name = "nameLabel"
        Me.nameLabel.Size = New System.Drawing.Size(265, 23)
        Me.nameLabel.TabIndex = 1
        Me.nameLabel.Text = "Label2"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 38)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Описание:"
        '
        'descriptionTextBox
        '
        Me.descriptionTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.descriptionTextBox.Location = New System.Drawing.Point(120, 35)
        Me.descriptionTextBox.Multiline = True
        Me.descriptionTextBox.Name = "descriptionTextBox"
        Me.descriptionTextBox.ReadOnly = True
        Me.descriptionTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.descriptionTextBox.Size = New System.Drawing.Size(262, 42)
        Me.descriptionTextBox.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 86)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(110, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Загружаемый файл:"
        '
        'serviceDllPathTextBox
        '
        Me.serviceDllPathTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.serviceDllPathTextBox.Location = New System.Drawing.Point(120, 83)
        Me.serviceDllPathTextBox.Name = "serviceDllPathTextBox"
        Me.serviceDllPathTextBox.ReadOnly = True
        Me.serviceDllPathTextBox.Size = New System.Drawing.Size(262, 20)
        Me.serviceDllPathTextBox.TabIndex = 5
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 112)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(73, 13)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Тип запуска:"
        '
        'startTypeComboBox
        '
        Me.startTypeComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.startTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.startTypeComboBox.FormattingEnabled = True
        Me.startTypeComboBox.Location = New System.Drawing.Point(120, 109)
        Me.startTypeComboBox.Name = "startTypeComboBox"
        Me.startTypeComboBox.Size = New System.Drawing.Size(262, 21)
        Me.startTypeComboBox.TabIndex = 7
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label6.Location = New System.Drawing.Point(12, 142)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(370, 2)
        Me.Label6.TabIndex = 8
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 152)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(223, 13)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Действие выполняемое при сбое службы."
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 176)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(77, 13)
        Me.Label8.TabIndex = 10
        Me.Label8.Text = "Первый сбой:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 203)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(73, 13)
        Me.Label9.TabIndex = 10
        Me.Label9.Text = "Второй сбой:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 230)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(109, 13)
        Me.Label10.TabIndex = 10
        Me.Label10.Text = "Последующие сбои:"
        '
        'firstFailureActionComboBox
        '
        Me.firstFailureActionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.firstFailureActionComboBox.FormattingEnabled = True
        Me.firstFailureActionComboBox.Location = New System.Drawing.Point(120, 173)
        Me.firstFailureActionComboBox.Name = "firstFailureActionComboBox"
        Me.firstFailureActionComboBox.Size = New System.Drawing.Size(262, 21)
        Me.firstFailureActionComboBox.TabIndex = 11
        '
        'secondFailureActionComboBox
        '
        Me.secondFailureActionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.secondFailureActionComboBox.FormattingEnabled = True
        Me.secondFailureActionComboBox.Location = New System.Drawing.Point(120, 200)
        Me.secondFailureActionComboBox.Name = "secondFailureActionComboBox"
        Me.secondFailureActionComboBox.Size = New System.Drawing.Size(262, 21)
        Me.secondFailureActionComboBox.TabIndex = 11
        '
        'nextFailureActionComboBox
        '
        Me.nextFailureActionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.nextFailureActionComboBox.FormattingEnabled = True
        Me.nextFailureActionComboBox.Location = New System.Drawing.Point(120, 227)
        Me.nextFailureActionComboBox.Name = "nextFailureActionComboBox"
        Me.nextFailureActionComboBox.Size = New System.Drawing.Size(262, 21)
        Me.nextFailureActionComboBox.TabIndex = 11
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(12, 256)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(162, 13)
        Me.Label11.TabIndex = 12
        Me.Label11.Text = "Сброс счетчика ошибок через:"
        '
        'resetFailureCounterDelayNumericUpDown
        '
        Me.resetFailureCounterDelayNumericUpDown.Location = New System.Drawing.Point(180, 254)
        Me.resetFailureCounterDelayNumericUpDown.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.resetFailureCounterDelayNumericUpDown.Name = "resetFailureCounterDelayNumericUpDown"
        Me.resetFailureCounterDelayNumericUpDown.Size = New System.Drawing.Size(68, 20)
        Me.resetFailureCounterDelayNumericUpDown.TabIndex = 13
        '
        'restartDelayNumericUpDown
        '
        Me.restartDelayNumericUpDown.Location = New System.Drawing.Point(180, 280)
        Me.restartDelayNumericUpDown.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.restartDelayNumericUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.restartDelayNumericUpDown.Name = "restartDelayNumericUpDown"
        Me.restartDelayNumericUpDown.Size = New System.Drawing.Size(68, 20)
        Me.restartDelayNumericUpDown.TabIndex = 13
        Me.restartDelayNumericUpDown.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(12, 282)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(145, 13)
        Me.Label12.TabIndex = 12
        Me.Label12.Text = "Перезапуск службы через:"
        '
        'Label13
        '
        Me.Label13.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label13.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label13.Location = New System.Drawing.Point(12, 310)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(370, 2)
        Me.Label13.TabIndex = 14
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(9, 317)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(64, 13)
        Me.Label14.TabIndex = 15
        Me.Label14.Text = "Состояние:"
        '
        'serviceStateLabel
        '
        Me.serviceStateLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.serviceStateLabel.Location = New System.Drawing.Point(117, 317)
        Me.serviceStateLabel.Name = "serviceStateLabel"
        Me.serviceStateLabel.Size = New System.Drawing.Size(265, 23)
        Me.serviceStateLabel.TabIndex = 1
        Me.serviceStateLabel.Text = "Label2"
        '
        'startServiceButton
        '
        Me.startServiceButton.BackColor = System.Drawing.SystemColors.Control
        Me.startServiceButton.Location = New System.Drawing.Point(10, 343)
        Me.startServiceButton.Name = "startServiceButton"
        Me.startServiceButton.Size = New System.Drawing.Size(75, 23)
        Me.startServiceButton.TabIndex = 16
        Me.startServiceButton.Text = "Пуск"
        Me.startServiceButton.UseVisualStyleBackColor = True
        '
        'stopServiceButton
        '
        Me.stopServiceButton.BackColor = System.Drawing.SystemColors.Control
        Me.stopServiceButton.Location = New System.Drawing.Point(99, 343)
        Me.stopServiceButton.Name = "stopServiceButton"
        Me.stopServiceButton.Size = New System.Drawing.Size(75, 23)
        Me.stopServiceButton.TabIndex = 16
        Me.stopServiceButton.Text = "Стоп"
        Me.stopServiceButton.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label16.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label16.Location = New System.Drawing.Point(12, 374)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(370, 2)
        Me.Label16.TabIndex = 17
        '
        'changeConfigButton
        '
        Me.changeConfigButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeConfigButton.Location = New System.Drawing.Point(226, 386)
        Me.changeConfigButton.Name = "changeConfigButton"
        Me.changeConfigButton.Size = New System.Drawing.Size(75, 23)
        Me.changeConfigButton.TabIndex = 18
        Me.changeConfigButton.Text = "Изменить"
        Me.changeConfigButton.UseVisualStyleBackColor = True
        '
        'cancelChangesButton
        '
        Me.cancelChangesButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelChangesButton.Location = New System.Drawing.Point(307, 386)
        Me.cancelChangesButton.Name = "cancelChangesButton"
        Me.cancelChangesButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelChangesButton.TabIndex = 18
        Me.cancelChangesButton.Text = "Отмена"
        Me.cancelChangesButton.UseVisualStyleBackColor = True
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(254, 256)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(31, 13)
        Me.Label17.TabIndex = 19
        Me.Label17.Text = "дней"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(254, 282)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(30, 13)
        Me.Label18.TabIndex = 19
        Me.Label18.Text = "мин."
        '
        'ServicePropertiesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(394, 421)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.cancelChangesButton)
        Me.Controls.Add(Me.changeConfigButton)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.stopServiceButton)
        Me.Controls.Add(Me.startServiceButton)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.restartDelayNumericUpDown)
        Me.Controls.Add(Me.resetFailureCounterDelayNumericUpDown)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.nextFailureActionComboBox)
        Me.Controls.Add(Me.secondFailureActionComboBox)
        Me.Controls.Add(Me.firstFailureActionComboBox)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.startTypeComboBox)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.serviceDllPathTextBox)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.descriptionTextBox)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.serviceStateLabel)
        Me.Controls.Add(Me.nameLabel)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ServicePropertiesForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        CType(Me.resetFailureCounterDelayNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.restartDelayNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents nameLabel As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents descriptionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents serviceDllPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents startTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents firstFailureActionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents secondFailureActionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents nextFailureActionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents resetFailureCounterDelayNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents restartDelayNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents serviceStateLabel As System.Windows.Forms.Label
    Friend WithEvents startServiceButton As System.Windows.Forms.Button
    Friend WithEvents stopServiceButton As System.Windows.Forms.Button
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents changeConfigButton As System.Windows.Forms.Button
    Friend WithEvents cancelChangesButton As System.Windows.Forms.Button
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
End Class
