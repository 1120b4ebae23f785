<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChicagoExchangeForm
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
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.exchangeActiveCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.syncFolderPathTextBox = New System.Windows.Forms.TextBox()
        Me.syncFolderPathBrowseButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.marketUserComboBox = New System.Windows.Forms.ComboBox()
        Me.changeMarketUserPasswordButton = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.filterComboBox = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.priceListNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.depthOfFullExportNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.depthDeleteOldDocsNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.exportScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.exportRestScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.importScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lastExportTimeLabel = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.lastExportRestTimeLabel = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.lastImportTimeLabel = New System.Windows.Forms.Label()
        Me.exportNowTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.exportNowButton = New System.Windows.Forms.Button()
        Me.importNowButton = New System.Windows.Forms.Button()
        Me.changeButton = New System.Windows.Forms.Button()
        Me.cancelEditButton = New System.Windows.Forms.Button()
        Me.updateLastTimeTimer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.priceListNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.depthOfFullExportNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.depthDeleteOldDocsNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 0
        '
        'exchangeActiveCheckBox
        '
        Me.exchangeActiveCheckBox.AutoSize = True
        Me.exchangeActiveCheckBox.Location = New System.Drawing.Point(190, 72)
        Me.exchangeActiveCheckBox.Name = "exchangeActiveCheckBox"
        Me.exchangeActiveCheckBox.Size = New System.Drawing.Size(106, 17)
        Me.exchangeActiveCheckBox.TabIndex = 1
        Me.exchangeActiveCheckBox.Text = "Обмен включен"
        Me.exchangeActiveCheckBox.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 101)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(122, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Папка синхронизации:"
        '
        'syncFolderPathTextBox
        '
        Me.syncFolderPathTextBox.Location = New System.Drawing.Point(190, 98)
        Me.syncFolderPathTextBox.Name = "syncFolderPathTextBox"
        Me.syncFolderPathTextBox.Size = New System.Drawing.Size(260, 20)
        Me.syncFolderPathTextBox.TabIndex = 3
        '
        'syncFolderPathBrowseButton
        '
        Me.syncFolderPathBrowseButton.Location = New System.Drawing.Point(456, 96)
        Me.syncFolderPathBrowseButton.Name = "syncFolderPathBrowseButton"
        Me.syncFolderPathBrowseButton.Size = New System.Drawing.Size(30, 23)
        Me.syncFolderPathBrowseButton.TabIndex = 4
        Me.syncFolderPathBrowseButton.Text = "..."
        Me.syncFolderPathBrowseButton.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 127)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(130, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Пользователь Маркета:"
        '
        'marketUserComboBox
        '
        Me.marketUserComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.marketUserComboBox.FormattingEnabled = True
        Me.marketUserComboBox.Location = New System.Drawing.Point(190, 124)
        Me.marketUserComboBox.Name = "marketUserComboBox"
        Me.marketUserComboBox.Size = New System.Drawing.Size(200, 21)
        Me.marketUserComboBox.TabIndex = 6
        '
        'changeMarketUserPasswordButton
        '
        Me.changeMarketUserPasswordButton.Location = New System.Drawing.Point(396, 123)
        Me.changeMarketUserPasswordButton.Name = "changeMarketUserPasswordButton"
        Me.changeMarketUserPasswordButton.Size = New System.Drawing.Size(75, 23)
        Me.changeMarketUserPasswordButton.TabIndex = 7
        Me.changeMarketUserPasswordButton.Text = "Пароль..."
        Me.changeMarketUserPasswordButton.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 153)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Фильтр:"
        '
        'filterComboBox
        '
        Me.filterComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.filterComboBox.FormattingEnabled = True
        Me.filterComboBox.Location = New System.Drawing.Point(190, 150)
        Me.filterComboBox.Name = "filterComboBox"
        Me.filterComboBox.Size = New System.Drawing.Size(200, 21)
        Me.filterComboBox.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 179)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(68, 13)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Код прайса:"
        '
        'priceListNumericUpDown
        '
        Me.priceListNumericUpDown.Location = New System.Drawing.Point(190, 177)
        Me.priceListNumericUpDown.Maximum = New Decimal(New Integer() {2147483647, 0, 0, 0})
        Me.priceListNumericUpDown.Name = "priceListNumericUpDown"
        Me.priceListNumericUpDown.Size = New System.Drawing.Size(120, 20)
        Me.priceListNumericUpDown.TabIndex = 11
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 205)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(171, 13)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Глубина полного экспорта, дней:"
        '
        'depthOfFullExportNumericUpDown
        '
        Me.depthOfFullExportNumericUpDown.Location = New System.Drawing.Point(190, 203)
        Me.depthOfFullExportNumericUpDown.Maximum = New Decimal(New Integer() {365, 0, 0, 0})
        Me.depthOfFullExportNumericUpDown.Name = "depthOfFullExportNumericUpDown"
        Me.depthOfFullExportNumericUpDown.Size = New System.Drawing.Size(120, 20)
        Me.depthOfFullExportNumericUpDown.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 231)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(172, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Удалять документы старше, дней:"
        '
        'depthDeleteOldDocsNumericUpDown
        '
        Me.depthDeleteOldDocsNumericUpDown.Location = New System.Drawing.Point(190, 229)
        Me.depthDeleteOldDocsNumericUpDown.Maximum = New Decimal(New Integer() {2147483647, 0, 0, 0})
        Me.depthDeleteOldDocsNumericUpDown.Name = "depthDeleteOldDocsNumericUpDown"
        Me.depthDeleteOldDocsNumericUpDown.Size = New System.Drawing.Size(120, 20)
        Me.depthDeleteOldDocsNumericUpDown.TabIndex = 15
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 260)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(114, 13)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Расписание экспорта:"
        '
        'exportScheduleControl
        '
        Me.exportScheduleControl.EditorTitle = "Расписание экспорта"
        Me.exportScheduleControl.Location = New System.Drawing.Point(190, 255)
        Me.exportScheduleControl.Name = "exportScheduleControl"
        Me.exportScheduleControl.Size = New System.Drawing.Size(296, 34)
        Me.exportScheduleControl.TabIndex = 17
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 298)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(160, 13)
        Me.Label8.TabIndex = 18
        Me.Label8.Text = "Расписание экспорта остатков:"
        '
        'exportRestScheduleControl
        '
        Me.exportRestScheduleControl.EditorTitle = "Расписание экспорта остатков"
        Me.exportRestScheduleControl.Location = New System.Drawing.Point(190, 293)
        Me.exportRestScheduleControl.Name = "exportRestScheduleControl"
        Me.exportRestScheduleControl.Size = New System.Drawing.Size(296, 34)
        Me.exportRestScheduleControl.TabIndex = 19
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 336)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(109, 13)
        Me.Label9.TabIndex = 20
        Me.Label9.Text = "Расписание импорта:"
        '
        'importScheduleControl
        '
        Me.importScheduleControl.EditorTitle = "Расписание импорта"
        Me.importScheduleControl.Location = New System.Drawing.Point(190, 331)
        Me.importScheduleControl.Name = "importScheduleControl"
        Me.importScheduleControl.Size = New System.Drawing.Size(296, 34)
        Me.importScheduleControl.TabIndex = 21
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 374)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(101, 13)
        Me.Label10.TabIndex = 22
        Me.Label10.Text = "Последний экспорт:"
        '
        'lastExportTimeLabel
        '
        Me.lastExportTimeLabel.AutoSize = True
        Me.lastExportTimeLabel.Location = New System.Drawing.Point(190, 374)
        Me.lastExportTimeLabel.Name = "lastExportTimeLabel"
        Me.lastExportTimeLabel.Size = New System.Drawing.Size(0, 13)
        Me.lastExportTimeLabel.TabIndex = 23
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(12, 394)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(147, 13)
        Me.Label11.TabIndex = 24
        Me.Label11.Text = "Последний экспорт остатков:"
        '
        'lastExportRestTimeLabel
        '
        Me.lastExportRestTimeLabel.AutoSize = True
        Me.lastExportRestTimeLabel.Location = New System.Drawing.Point(190, 394)
        Me.lastExportRestTimeLabel.Name = "lastExportRestTimeLabel"
        Me.lastExportRestTimeLabel.Size = New System.Drawing.Size(0, 13)
        Me.lastExportRestTimeLabel.TabIndex = 25
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(12, 414)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(96, 13)
        Me.Label12.TabIndex = 26
        Me.Label12.Text = "Последний импорт:"
        '
        'lastImportTimeLabel
        '
        Me.lastImportTimeLabel.AutoSize = True
        Me.lastImportTimeLabel.Location = New System.Drawing.Point(190, 414)
        Me.lastImportTimeLabel.Name = "lastImportTimeLabel"
        Me.lastImportTimeLabel.Size = New System.Drawing.Size(0, 13)
        Me.lastImportTimeLabel.TabIndex = 27
        '
        'exportNowTypeComboBox
        '
        Me.exportNowTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.exportNowTypeComboBox.FormattingEnabled = True
        Me.exportNowTypeComboBox.Items.AddRange(New Object() {"Полный экспорт", "Товарные остатки"})
        Me.exportNowTypeComboBox.Location = New System.Drawing.Point(190, 440)
        Me.exportNowTypeComboBox.Name = "exportNowTypeComboBox"
        Me.exportNowTypeComboBox.Size = New System.Drawing.Size(130, 21)
        Me.exportNowTypeComboBox.TabIndex = 28
        '
        'exportNowButton
        '
        Me.exportNowButton.Location = New System.Drawing.Point(326, 439)
        Me.exportNowButton.Name = "exportNowButton"
        Me.exportNowButton.Size = New System.Drawing.Size(140, 23)
        Me.exportNowButton.TabIndex = 29
        Me.exportNowButton.Text = "Экспортировать сейчас"
        Me.exportNowButton.UseVisualStyleBackColor = True
        '
        'importNowButton
        '
        Me.importNowButton.Location = New System.Drawing.Point(326, 468)
        Me.importNowButton.Name = "importNowButton"
        Me.importNowButton.Size = New System.Drawing.Size(140, 23)
        Me.importNowButton.TabIndex = 30
        Me.importNowButton.Text = "Импортировать сейчас"
        Me.importNowButton.UseVisualStyleBackColor = True
        '
        'changeButton
        '
        Me.changeButton.Location = New System.Drawing.Point(188, 511)
        Me.changeButton.Name = "changeButton"
        Me.changeButton.Size = New System.Drawing.Size(75, 23)
        Me.changeButton.TabIndex = 31
        Me.changeButton.Text = "Изменить"
        Me.changeButton.UseVisualStyleBackColor = True
        '
        'cancelEditButton
        '
        Me.cancelEditButton.Location = New System.Drawing.Point(275, 511)
        Me.cancelEditButton.Name = "cancelEditButton"
        Me.cancelEditButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelEditButton.TabIndex = 32
        Me.cancelEditButton.Text = "Отмена"
        Me.cancelEditButton.UseVisualStyleBackColor = True
        '
        'updateLastTimeTimer
        '
        Me.updateLastTimeTimer.Interval = 10000
        '
        'ChicagoExchangeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.cancelEditButton)
        Me.Controls.Add(Me.changeButton)
        Me.Controls.Add(Me.importNowButton)
        Me.Controls.Add(Me.exportNowButton)
        Me.Controls.Add(Me.exportNowTypeComboBox)
        Me.Controls.Add(Me.lastImportTimeLabel)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.lastExportRestTimeLabel)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.lastExportTimeLabel)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.importScheduleControl)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.exportRestScheduleControl)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.exportScheduleControl)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.depthDeleteOldDocsNumericUpDown)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.depthOfFullExportNumericUpDown)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.priceListNumericUpDown)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.filterComboBox)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.changeMarketUserPasswordButton)
        Me.Controls.Add(Me.marketUserComboBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.syncFolderPathBrowseButton)
        Me.Controls.Add(Me.syncFolderPathTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.exchangeActiveCheckBox)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "ChicagoExchangeForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Обмен с ST-Чикаго"
        CType(Me.priceListNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.depthOfFullExportNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.depthDeleteOldDocsNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents exchangeActiveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents syncFolderPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents syncFolderPathBrowseButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents marketUserComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents changeMarketUserPasswordButton As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents filterComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents priceListNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents depthOfFullExportNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents depthDeleteOldDocsNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents exportScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents exportRestScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents importScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lastExportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lastExportRestTimeLabel As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lastImportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents exportNowTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents exportNowButton As System.Windows.Forms.Button
    Friend WithEvents importNowButton As System.Windows.Forms.Button
    Friend WithEvents changeButton As System.Windows.Forms.Button
    Friend WithEvents cancelEditButton As System.Windows.Forms.Button
    Friend WithEvents updateLastTimeTimer As System.Windows.Forms.Timer
End Class
