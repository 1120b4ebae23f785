<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CheckerForm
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
        Me.cancelOrCloseButton = New System.Windows.Forms.Button
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.settingsTextBox = New System.Windows.Forms.TextBox
        Me.titleLabel = New System.Windows.Forms.Label
        Me.logTextBox = New System.Windows.Forms.TextBox
        Me.resultTitleLabel = New System.Windows.Forms.Label
        Me.checkerBackgroundWorker = New System.ComponentModel.BackgroundWorker
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cancelOrCloseButton
        '
        Me.cancelOrCloseButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cancelOrCloseButton.Location = New System.Drawing.Point(209, 284)
        Me.cancelOrCloseButton.Name = "cancelOrCloseButton"
        Me.cancelOrCloseButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelOrCloseButton.TabIndex = 0
        Me.cancelOrCloseButton.Text = "Отмена"
        Me.cancelOrCloseButton.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 12)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.settingsTextBox)
        Me.SplitContainer1.Panel1.Controls.Add(Me.titleLabel)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.logTextBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.resultTitleLabel)
        Me.SplitContainer1.Size = New System.Drawing.Size(468, 266)
        Me.SplitContainer1.SplitterDistance = 136
        Me.SplitContainer1.SplitterWidth = 10
        Me.SplitContainer1.TabIndex = 1
        '
        'settingsTextBox
        '
        Me.settingsTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.settingsTextBox.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.settingsTextBox.Location = New System.Drawing.Point(6, 26)
        Me.settingsTextBox.Multiline = True
        Me.settingsTextBox.Name = "settingsTextBox"
        Me.settingsTextBox.ReadOnly = True
        Me.settingsTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.settingsTextBox.Size = New System.Drawing.Size(459, 107)
        Me.settingsTextBox.TabIndex = 1
        '
        'titleLabel
        '
        Me.titleLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.titleLabel.Location = New System.Drawing.Point(3, 0)
        Me.titleLabel.Name = "titleLabel"
        Me.titleLabel.Size = New System.Drawing.Size(462, 23)
        Me.titleLabel.TabIndex = 0
        '
        'logTextBox
        '
        Me.logTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.logTextBox.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.logTextBox.Location = New System.Drawing.Point(6, 26)
        Me.logTextBox.Multiline = True
        Me.logTextBox.Name = "logTextBox"
        Me.logTextBox.ReadOnly = True
        Me.logTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.logTextBox.Size = New System.Drawing.Size(459, 91)
        Me.logTextBox.TabIndex = 1
        '
        'resultTitleLabel
        '
        Me.resultTitleLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.resultTitleLabel.Location = New System.Drawing.Point(3, 0)
        Me.resultTitleLabel.Name = "resultTitleLabel"
        Me.resultTitleLabel.Size = New System.Drawing.Size(462, 23)
        Me.resultTitleLabel.TabIndex = 0
        Me.resultTitleLabel.Text = "Результаты проверки:"
        '
        'checkerBackgroundWorker
        '
        Me.checkerBackgroundWorker.WorkerSupportsCancellation = True
        '
        'CheckerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(492, 319)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.cancelOrCloseButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CheckerForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CheckerForm"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cancelOrCloseButton As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents settingsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents titleLabel As System.Windows.Forms.Label
    Friend WithEvents logTextBox As System.Windows.Forms.TextBox
    Friend WithEvents resultTitleLabel As System.Windows.Forms.Label
    Friend WithEvents checkerBackgroundWorker As System.ComponentModel.BackgroundWorker
End Class
