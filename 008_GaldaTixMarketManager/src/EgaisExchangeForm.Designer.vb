<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EgaisExchangeForm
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
        Me.cancelEditButton = New System.Windows.Forms.Button
        Me.changeButton = New System.Windows.Forms.Button
        Me.exchangeActiveCheckBox = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.changeMarketUserPasswordButton = New System.Windows.Forms.Button
        Me.marketUserComboBox = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.lastImportTimeLabel = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.importNowButton = New System.Windows.Forms.Button
        Me.UtmsDataGrid = New System.Windows.Forms.DataGridView
        Me.SelectedCol = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.NameCol = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.IdCol = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.importScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl
        CType(Me.UtmsDataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cancelEditButton
        '
        Me.cancelEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelEditButton.Location = New System.Drawing.Point(277, 506)
        Me.cancelEditButton.Name = "cancelEditButton"
        Me.cancelEditButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelEditButton.TabIndex = 8
        Me.cancelEditButton.Text = "Отмена"
        Me.cancelEditButton.UseVisualStyleBackColor = True
        '
        'changeButton
        '
        Me.changeButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeButton.Location = New System.Drawing.Point(196, 506)
        Me.changeButton.Name = "changeButton"
        Me.changeButton.Size = New System.Drawing.Size(75, 23)
        Me.changeButton.TabIndex = 7
        Me.changeButton.Text = "Изменить"
        Me.changeButton.UseVisualStyleBackColor = True
        '
        'exchangeActiveCheckBox
        '
        Me.exchangeActiveCheckBox.AutoSize = True
        Me.exchangeActiveCheckBox.Location = New System.Drawing.Point(12, 510)
        Me.exchangeActiveCheckBox.Name = "exchangeActiveCheckBox"
        Me.exchangeActiveCheckBox.Size = New System.Drawing.Size(106, 17)
        Me.exchangeActiveCheckBox.TabIndex = 18
        Me.exchangeActiveCheckBox.Text = "Обмен включен"
        Me.exchangeActiveCheckBox.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label2.Location = New System.Drawing.Point(9, 39)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 13)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "УТМ (Склады)"
        '
        'changeMarketUserPasswordButton
        '
        Me.changeMarketUserPasswordButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeMarketUserPasswordButton.BackgroundImage = My.Resources.Resources.key_vert_22x22
        Me.changeMarketUserPasswordButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeMarketUserPasswordButton.Enabled = False
        Me.changeMarketUserPasswordButton.Location = New System.Drawing.Point(495, 18)
        Me.changeMarketUserPasswordButton.Name = "changeMarketUserPasswordButton"
        Me.changeMarketUserPasswordButton.Size = New System.Drawing.Size(39, 31)
        Me.changeMarketUserPasswordButton.TabIndex = 33
        Me.changeMarketUserPasswordButton.UseVisualStyleBackColor = True
        '
        'marketUserComboBox
        '
        Me.marketUserComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.marketUserComboBox.FormattingEnabled = True
        Me.marketUserComboBox.Location = New System.Drawing.Point(268, 24)
        Me.marketUserComboBox.Name = "marketUserComboBox"
        Me.marketUserComboBox.Size = New System.Drawing.Size(221, 21)
        Me.marketUserComboBox.TabIndex = 32
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(265, 7)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(130, 13)
        Me.Label7.TabIndex = 31
        Me.Label7.Text = "Пользователь Маркета:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(9, 212)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(117, 13)
        Me.Label9.TabIndex = 35
        Me.Label9.Text = "Расписание импорта:"
        '
        'lastImportTimeLabel
        '
        Me.lastImportTimeLabel.Location = New System.Drawing.Point(287, 301)
        Me.lastImportTimeLabel.Name = "lastImportTimeLabel"
        Me.lastImportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastImportTimeLabel.TabIndex = 37
        Me.lastImportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(13, 301)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(267, 23)
        Me.Label17.TabIndex = 36
        Me.Label17.Text = "Время последнего 'Импорта':"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'importNowButton
        '
        Me.importNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.importNowButton.Location = New System.Drawing.Point(385, 327)
        Me.importNowButton.Name = "importNowButton"
        Me.importNowButton.Size = New System.Drawing.Size(150, 23)
        Me.importNowButton.TabIndex = 38
        Me.importNowButton.Text = "Импортировать сейчас"
        Me.importNowButton.UseVisualStyleBackColor = True
        '
        'UtmsDataGrid
        '
        Me.UtmsDataGrid.AllowUserToAddRows = False
        Me.UtmsDataGrid.AllowUserToDeleteRows = False
        Me.UtmsDataGrid.AllowUserToResizeRows = False
        Me.UtmsDataGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.UtmsDataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.UtmsDataGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.SelectedCol, Me.NameCol, Me.IdCol})
        Me.UtmsDataGrid.Location = New System.Drawing.Point(12, 59)
        Me.UtmsDataGrid.MultiSelect = False
        Me.UtmsDataGrid.Name = "UtmsDataGrid"
        Me.UtmsDataGrid.RowHeadersVisible = False
        Me.UtmsDataGrid.Size = New System.Drawing.Size(523, 150)
        Me.UtmsDataGrid.TabIndex = 39
        '
        'SelectedCol
        '
        Me.SelectedCol.FillWeight = 30.0!
        Me.SelectedCol.HeaderText = ""
        Me.SelectedCol.Name = "SelectedCol"
        Me.SelectedCol.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.SelectedCol.Width = 30
        '
        'NameCol
        '
        Me.NameCol.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.NameCol.HeaderText = "Склады"
        Me.NameCol.Name = "NameCol"
        Me.NameCol.ReadOnly = True
        '
        'IdCol
        '
        Me.IdCol.HeaderText = "Код склада"
        Me.IdCol.Name = "IdCol"
        Me.IdCol.Visible = False
        '
        'importScheduleControl
        '
        Me.importScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.importScheduleControl.EditorTitle = Nothing
        Me.importScheduleControl.Location = New System.Drawing.Point(12, 228)
        Me.importScheduleControl.Name = "importScheduleControl"
        Me.importScheduleControl.Size = New System.Drawing.Size(523, 70)
        Me.importScheduleControl.TabIndex = 34
        '
        'EgaisExchangeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 541)
        Me.Controls.Add(Me.UtmsDataGrid)
        Me.Controls.Add(Me.importNowButton)
        Me.Controls.Add(Me.lastImportTimeLabel)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.importScheduleControl)
        Me.Controls.Add(Me.changeMarketUserPasswordButton)
        Me.Controls.Add(Me.marketUserComboBox)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.exchangeActiveCheckBox)
        Me.Controls.Add(Me.cancelEditButton)
        Me.Controls.Add(Me.changeButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "EgaisExchangeForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Обмен с ЕГАИС"
        CType(Me.UtmsDataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cancelEditButton As System.Windows.Forms.Button
    Friend WithEvents changeButton As System.Windows.Forms.Button
    Friend WithEvents exchangeActiveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents changeMarketUserPasswordButton As System.Windows.Forms.Button
    Friend WithEvents marketUserComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents importScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents lastImportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents importNowButton As System.Windows.Forms.Button
    Friend WithEvents UtmsDataGrid As System.Windows.Forms.DataGridView
    Friend WithEvents SelectedCol As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents NameCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IdCol As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
