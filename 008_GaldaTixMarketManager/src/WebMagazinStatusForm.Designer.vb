<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WebMagazinStatusForm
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
        Me.statusGrid = New System.Windows.Forms.DataGridView()
        Me.webStatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.marketStatusColumn = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.buttonsPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.closeButton = New System.Windows.Forms.Button()
        Me.okButton = New System.Windows.Forms.Button()
        CType(Me.statusGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.buttonsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'statusGrid
        '
        Me.statusGrid.AllowUserToAddRows = False
        Me.statusGrid.AllowUserToDeleteRows = False
        Me.statusGrid.AutoGenerateColumns = False
        Me.statusGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.statusGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.webStatusColumn, Me.marketStatusColumn})
        Me.statusGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.statusGrid.Location = New System.Drawing.Point(0, 0)
        Me.statusGrid.Name = "statusGrid"
        Me.statusGrid.RowHeadersVisible = False
        Me.statusGrid.Size = New System.Drawing.Size(484, 332)
        Me.statusGrid.TabIndex = 0
        '
        'webStatusColumn
        '
        Me.webStatusColumn.DataPropertyName = "Наименование_статуса"
        Me.webStatusColumn.HeaderText = "Статус Веб магазина"
        Me.webStatusColumn.Name = "webStatusColumn"
        Me.webStatusColumn.ReadOnly = True
        '
        'marketStatusColumn
        '
        Me.marketStatusColumn.DataPropertyName = "Статус_маркета"
        Me.marketStatusColumn.HeaderText = "Статус Маркета"
        Me.marketStatusColumn.Name = "marketStatusColumn"
        '
        'buttonsPanel
        '
        Me.buttonsPanel.AutoSize = True
        Me.buttonsPanel.Controls.Add(Me.closeButton)
        Me.buttonsPanel.Controls.Add(Me.okButton)
        Me.buttonsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.buttonsPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.buttonsPanel.Location = New System.Drawing.Point(0, 332)
        Me.buttonsPanel.Name = "buttonsPanel"
        Me.buttonsPanel.Size = New System.Drawing.Size(484, 29)
        Me.buttonsPanel.TabIndex = 1
        '
        'closeButton
        '
        Me.closeButton.AutoSize = True
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(406, 3)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(75, 23)
        Me.closeButton.TabIndex = 1
        Me.closeButton.Text = "Отмена"
        '
        'okButton
        '
        Me.okButton.AutoSize = True
        Me.okButton.Location = New System.Drawing.Point(325, 3)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(75, 23)
        Me.okButton.TabIndex = 0
        Me.okButton.Text = "Сохранить"
        '
        'WebMagazinStatusForm
        '
        Me.CancelButton = Me.closeButton
        Me.ClientSize = New System.Drawing.Size(484, 361)
        Me.Controls.Add(Me.statusGrid)
        Me.Controls.Add(Me.buttonsPanel)
        Me.Name = "WebMagazinStatusForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Соответствие статусов заказов Веб магазина и Маркета"
        CType(Me.statusGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.buttonsPanel.ResumeLayout(False)
        Me.buttonsPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents statusGrid As System.Windows.Forms.DataGridView
    Friend WithEvents webStatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents marketStatusColumn As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents buttonsPanel As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents closeButton As System.Windows.Forms.Button
    Friend WithEvents okButton As System.Windows.Forms.Button
End Class
