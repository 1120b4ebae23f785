<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MarketExchangeScheduleForm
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
        Me.exchangeScheduleLabel = New System.Windows.Forms.Label
        Me.exchangeSchemaLabel = New System.Windows.Forms.Label
        Me.exchangeSchemaComboBox = New System.Windows.Forms.ComboBox
        Me.exchangeScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl
        Me.cancelChangesButton = New System.Windows.Forms.Button
        Me.okButton = New System.Windows.Forms.Button
        Me.lblFilePath = New System.Windows.Forms.Label
        Me.ExchangeSchemasButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'exchangeScheduleLabel
        '
        Me.exchangeScheduleLabel.AutoSize = True
        Me.exchangeScheduleLabel.Location = New System.Drawing.Point(7, 77)
        Me.exchangeScheduleLabel.Name = "exchangeScheduleLabel"
        Me.exchangeScheduleLabel.Size = New System.Drawing.Size(118, 13)
        Me.exchangeScheduleLabel.TabIndex = 3
        Me.exchangeScheduleLabel.Text = "Расписание экспорта"
        '
        'exchangeSchemaLabel
        '
        Me.exchangeSchemaLabel.AutoSize = True
        Me.exchangeSchemaLabel.Location = New System.Drawing.Point(7, 4)
        Me.exchangeSchemaLabel.Name = "exchangeSchemaLabel"
        Me.exchangeSchemaLabel.Size = New System.Drawing.Size(89, 13)
        Me.exchangeSchemaLabel.TabIndex = 51
        Me.exchangeSchemaLabel.Text = "Схема экспорта"
        '
        'exchangeSchemaComboBox
        '
        Me.exchangeSchemaComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.exchangeSchemaComboBox.FormattingEnabled = True
        Me.exchangeSchemaComboBox.Location = New System.Drawing.Point(10, 22)
        Me.exchangeSchemaComboBox.Name = "exchangeSchemaComboBox"
        Me.exchangeSchemaComboBox.Size = New System.Drawing.Size(282, 21)
        Me.exchangeSchemaComboBox.TabIndex = 50
        '
        'exchangeScheduleControl
        '
        Me.exchangeScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.exchangeScheduleControl.EditorTitle = Nothing
        Me.exchangeScheduleControl.Location = New System.Drawing.Point(10, 95)
        Me.exchangeScheduleControl.Name = "exchangeScheduleControl"
        Me.exchangeScheduleControl.Size = New System.Drawing.Size(318, 58)
        Me.exchangeScheduleControl.TabIndex = 4
        '
        'cancelChangesButton
        '
        Me.cancelChangesButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelChangesButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cancelChangesButton.Location = New System.Drawing.Point(252, 159)
        Me.cancelChangesButton.Name = "cancelChangesButton"
        Me.cancelChangesButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelChangesButton.TabIndex = 53
        Me.cancelChangesButton.Text = "Отмена"
        Me.cancelChangesButton.UseVisualStyleBackColor = True
        '
        'okButton
        '
        Me.okButton.BackColor = System.Drawing.SystemColors.Control
        Me.okButton.Location = New System.Drawing.Point(171, 159)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(75, 23)
        Me.okButton.TabIndex = 52
        Me.okButton.Text = "OK"
        Me.okButton.UseVisualStyleBackColor = True
        '
        'lblFilePath
        '
        Me.lblFilePath.AutoSize = True
        Me.lblFilePath.Location = New System.Drawing.Point(8, 46)
        Me.lblFilePath.Name = "lblFilePath"
        Me.lblFilePath.Size = New System.Drawing.Size(34, 13)
        Me.lblFilePath.TabIndex = 54
        Me.lblFilePath.Text = "Путь:"
        '
        'ExchangeSchemasButton
        '
        Me.ExchangeSchemasButton.Location = New System.Drawing.Point(298, 21)
        Me.ExchangeSchemasButton.Name = "ExchangeSchemasButton"
        Me.ExchangeSchemasButton.Size = New System.Drawing.Size(31, 24)
        Me.ExchangeSchemasButton.TabIndex = 55
        Me.ExchangeSchemasButton.Text = ".."
        Me.ExchangeSchemasButton.UseVisualStyleBackColor = True
        '
        'MarketExchangeScheduleForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(341, 191)
        Me.Controls.Add(Me.ExchangeSchemasButton)
        Me.Controls.Add(Me.lblFilePath)
        Me.Controls.Add(Me.cancelChangesButton)
        Me.Controls.Add(Me.okButton)
        Me.Controls.Add(Me.exchangeSchemaLabel)
        Me.Controls.Add(Me.exchangeSchemaComboBox)
        Me.Controls.Add(Me.exchangeScheduleLabel)
        Me.Controls.Add(Me.exchangeScheduleControl)
        Me.Name = "MarketExchangeScheduleForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Расписание экспорта"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents exchangeScheduleLabel As System.Windows.Forms.Label
    Friend WithEvents exchangeScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents exchangeSchemaLabel As System.Windows.Forms.Label
    Friend WithEvents exchangeSchemaComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents cancelChangesButton As System.Windows.Forms.Button
    Friend WithEvents okButton As System.Windows.Forms.Button
    Friend WithEvents lblFilePath As System.Windows.Forms.Label
    Friend WithEvents ExchangeSchemasButton As System.Windows.Forms.Button
End Class
