<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MarketExchangeForm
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
        Me.components = New System.ComponentModel.Container
        Me.cancelEditButton = New System.Windows.Forms.Button
        Me.exchangeTabControl = New System.Windows.Forms.TabControl
        Me.commonTabPage = New System.Windows.Forms.TabPage
        Me.EmailSettingsButton = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.EmailTextBox = New System.Windows.Forms.TextBox
        Me.Label27 = New System.Windows.Forms.Label
        Me.WebServiceUrlTextBox = New System.Windows.Forms.TextBox
        Me.Label25 = New System.Windows.Forms.Label
        Me.WebServiceLoginTextBox = New System.Windows.Forms.TextBox
        Me.Label26 = New System.Windows.Forms.Label
        Me.WebServicePasswordTextBox = New System.Windows.Forms.TextBox
        Me.Label35 = New System.Windows.Forms.Label
        Me.decimalSeparatorComboBox = New System.Windows.Forms.ComboBox
        Me.Label32 = New System.Windows.Forms.Label
        Me.schemaNameTextBox = New System.Windows.Forms.TextBox
        Me.SenderIdLabel = New System.Windows.Forms.Label
        Me.contractComboBox = New System.Windows.Forms.ComboBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.partnerComboBox = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.changeMarketUserPasswordButton = New System.Windows.Forms.Button
        Me.marketUserComboBox = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.exchangeActiveCheckBox = New System.Windows.Forms.CheckBox
        Me.syncFolderPathTextBox = New System.Windows.Forms.TextBox
        Me.syncFolderPathBrowseButton = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.exportTabPage = New System.Windows.Forms.TabPage
        Me.fileOpenButton = New System.Windows.Forms.Button
        Me.deleteExportScheduleButton = New System.Windows.Forms.Button
        Me.editExportScheduleButton = New System.Windows.Forms.Button
        Me.addExportScheduleButton = New System.Windows.Forms.Button
        Me.lastExportTimeLabel = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.ExportSchedulesDataGridView = New System.Windows.Forms.DataGridView
        Me.ExportSchemaNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ExportScheduleColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.schedulesContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ДобавитьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ИзменитьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.УдалитьToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.exportNowButton = New System.Windows.Forms.Button
        Me.importTabPage = New System.Windows.Forms.TabPage
        Me.importDatePicker = New System.Windows.Forms.DateTimePicker
        Me.importFileOpenButton = New System.Windows.Forms.Button
        Me.deleteImportScheduleButton = New System.Windows.Forms.Button
        Me.editImportScheduleButton = New System.Windows.Forms.Button
        Me.addImportScheduleButton = New System.Windows.Forms.Button
        Me.ImportSchedulesDataGridView = New System.Windows.Forms.DataGridView
        Me.ImportSchemaNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ImportSchedule = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label18 = New System.Windows.Forms.Label
        Me.depthDeleteOldDocsNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me.importForDateCheckBox = New System.Windows.Forms.CheckBox
        Me.deleteOldDocsCheckBox = New System.Windows.Forms.CheckBox
        Me.lastImportTimeLabel = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.importNowButton = New System.Windows.Forms.Button
        Me.changeButton = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.folderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.LastExchangeTimeUpdateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TryCountLabel = New System.Windows.Forms.Label
        Me.exchangeTabControl.SuspendLayout()
        Me.commonTabPage.SuspendLayout()
        Me.exportTabPage.SuspendLayout()
        CType(Me.ExportSchedulesDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.schedulesContextMenu.SuspendLayout()
        Me.importTabPage.SuspendLayout()
        CType(Me.ImportSchedulesDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.depthDeleteOldDocsNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cancelEditButton
        '
        Me.cancelEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelEditButton.Location = New System.Drawing.Point(269, 512)
        Me.cancelEditButton.Name = "cancelEditButton"
        Me.cancelEditButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelEditButton.TabIndex = 10
        Me.cancelEditButton.Text = "Отмена"
        Me.cancelEditButton.UseVisualStyleBackColor = True
        '
        'exchangeTabControl
        '
        Me.exchangeTabControl.Controls.Add(Me.commonTabPage)
        Me.exchangeTabControl.Controls.Add(Me.exportTabPage)
        Me.exchangeTabControl.Controls.Add(Me.importTabPage)
        Me.exchangeTabControl.Location = New System.Drawing.Point(0, 60)
        Me.exchangeTabControl.Name = "exchangeTabControl"
        Me.exchangeTabControl.SelectedIndex = 0
        Me.exchangeTabControl.Size = New System.Drawing.Size(544, 441)
        Me.exchangeTabControl.TabIndex = 8
        '
        'commonTabPage
        '
        Me.commonTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.commonTabPage.Controls.Add(Me.EmailSettingsButton)
        Me.commonTabPage.Controls.Add(Me.Label1)
        Me.commonTabPage.Controls.Add(Me.EmailTextBox)
        Me.commonTabPage.Controls.Add(Me.Label27)
        Me.commonTabPage.Controls.Add(Me.WebServiceUrlTextBox)
        Me.commonTabPage.Controls.Add(Me.Label25)
        Me.commonTabPage.Controls.Add(Me.WebServiceLoginTextBox)
        Me.commonTabPage.Controls.Add(Me.Label26)
        Me.commonTabPage.Controls.Add(Me.WebServicePasswordTextBox)
        Me.commonTabPage.Controls.Add(Me.Label35)
        Me.commonTabPage.Controls.Add(Me.decimalSeparatorComboBox)
        Me.commonTabPage.Controls.Add(Me.Label32)
        Me.commonTabPage.Controls.Add(Me.schemaNameTextBox)
        Me.commonTabPage.Controls.Add(Me.SenderIdLabel)
        Me.commonTabPage.Controls.Add(Me.contractComboBox)
        Me.commonTabPage.Controls.Add(Me.Label12)
        Me.commonTabPage.Controls.Add(Me.partnerComboBox)
        Me.commonTabPage.Controls.Add(Me.Label6)
        Me.commonTabPage.Controls.Add(Me.changeMarketUserPasswordButton)
        Me.commonTabPage.Controls.Add(Me.marketUserComboBox)
        Me.commonTabPage.Controls.Add(Me.Label7)
        Me.commonTabPage.Controls.Add(Me.exchangeActiveCheckBox)
        Me.commonTabPage.Controls.Add(Me.syncFolderPathTextBox)
        Me.commonTabPage.Controls.Add(Me.syncFolderPathBrowseButton)
        Me.commonTabPage.Controls.Add(Me.Label2)
        Me.commonTabPage.Location = New System.Drawing.Point(4, 22)
        Me.commonTabPage.Name = "commonTabPage"
        Me.commonTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.commonTabPage.Size = New System.Drawing.Size(536, 415)
        Me.commonTabPage.TabIndex = 0
        Me.commonTabPage.Text = "Общие"
        '
        'EmailSettingsButton
        '
        Me.EmailSettingsButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.EmailSettingsButton.BackColor = System.Drawing.SystemColors.Control
        Me.EmailSettingsButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.EmailSettingsButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.EmailSettingsButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.EmailSettingsButton.Location = New System.Drawing.Point(492, 312)
        Me.EmailSettingsButton.Name = "EmailSettingsButton"
        Me.EmailSettingsButton.Size = New System.Drawing.Size(39, 22)
        Me.EmailSettingsButton.TabIndex = 63
        Me.EmailSettingsButton.Text = "..."
        Me.EmailSettingsButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(249, 297)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(103, 13)
        Me.Label1.TabIndex = 62
        Me.Label1.Text = "Email для отправки"
        '
        'EmailTextBox
        '
        Me.EmailTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.EmailTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.EmailTextBox.Location = New System.Drawing.Point(252, 314)
        Me.EmailTextBox.Name = "EmailTextBox"
        Me.EmailTextBox.Size = New System.Drawing.Size(234, 20)
        Me.EmailTextBox.TabIndex = 61
        Me.EmailTextBox.Tag = "9"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(250, 109)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(111, 13)
        Me.Label27.TabIndex = 60
        Me.Label27.Text = "Адрес WEB сервиса"
        '
        'WebServiceUrlTextBox
        '
        Me.WebServiceUrlTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.WebServiceUrlTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.WebServiceUrlTextBox.Location = New System.Drawing.Point(252, 128)
        Me.WebServiceUrlTextBox.Multiline = True
        Me.WebServiceUrlTextBox.Name = "WebServiceUrlTextBox"
        Me.WebServiceUrlTextBox.Size = New System.Drawing.Size(277, 37)
        Me.WebServiceUrlTextBox.TabIndex = 59
        Me.WebServiceUrlTextBox.Tag = "9"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(250, 182)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(38, 13)
        Me.Label25.TabIndex = 58
        Me.Label25.Text = "Логин"
        '
        'WebServiceLoginTextBox
        '
        Me.WebServiceLoginTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.WebServiceLoginTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.WebServiceLoginTextBox.Location = New System.Drawing.Point(253, 199)
        Me.WebServiceLoginTextBox.Name = "WebServiceLoginTextBox"
        Me.WebServiceLoginTextBox.Size = New System.Drawing.Size(276, 20)
        Me.WebServiceLoginTextBox.TabIndex = 57
        Me.WebServiceLoginTextBox.Tag = "9"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(250, 224)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(45, 13)
        Me.Label26.TabIndex = 56
        Me.Label26.Text = "Пароль"
        '
        'WebServicePasswordTextBox
        '
        Me.WebServicePasswordTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.WebServicePasswordTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.WebServicePasswordTextBox.Location = New System.Drawing.Point(253, 241)
        Me.WebServicePasswordTextBox.Name = "WebServicePasswordTextBox"
        Me.WebServicePasswordTextBox.Size = New System.Drawing.Size(276, 20)
        Me.WebServicePasswordTextBox.TabIndex = 55
        Me.WebServicePasswordTextBox.Tag = "9"
        Me.WebServicePasswordTextBox.Text = "password"
        Me.WebServicePasswordTextBox.UseSystemPasswordChar = True
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(6, 223)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(149, 13)
        Me.Label35.TabIndex = 49
        Me.Label35.Text = "Разделитель дробной части"
        Me.Label35.Visible = False
        '
        'decimalSeparatorComboBox
        '
        Me.decimalSeparatorComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.decimalSeparatorComboBox.FormattingEnabled = True
        Me.decimalSeparatorComboBox.Items.AddRange(New Object() {"Точка", "Запятая"})
        Me.decimalSeparatorComboBox.Location = New System.Drawing.Point(9, 240)
        Me.decimalSeparatorComboBox.Name = "decimalSeparatorComboBox"
        Me.decimalSeparatorComboBox.Size = New System.Drawing.Size(223, 21)
        Me.decimalSeparatorComboBox.TabIndex = 48
        Me.decimalSeparatorComboBox.Visible = False
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(6, 9)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(160, 13)
        Me.Label32.TabIndex = 44
        Me.Label32.Text = "Наименование схемы обмена"
        '
        'schemaNameTextBox
        '
        Me.schemaNameTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.schemaNameTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.schemaNameTextBox.Location = New System.Drawing.Point(9, 26)
        Me.schemaNameTextBox.Name = "schemaNameTextBox"
        Me.schemaNameTextBox.Size = New System.Drawing.Size(223, 20)
        Me.schemaNameTextBox.TabIndex = 43
        Me.schemaNameTextBox.Tag = "9"
        '
        'SenderIdLabel
        '
        Me.SenderIdLabel.AutoSize = True
        Me.SenderIdLabel.Location = New System.Drawing.Point(8, 202)
        Me.SenderIdLabel.Name = "SenderIdLabel"
        Me.SenderIdLabel.Size = New System.Drawing.Size(64, 13)
        Me.SenderIdLabel.TabIndex = 41
        Me.SenderIdLabel.Text = "Sender ID : "
        Me.SenderIdLabel.Visible = False
        '
        'contractComboBox
        '
        Me.contractComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.contractComboBox.FormattingEnabled = True
        Me.contractComboBox.Location = New System.Drawing.Point(9, 175)
        Me.contractComboBox.Name = "contractComboBox"
        Me.contractComboBox.Size = New System.Drawing.Size(223, 21)
        Me.contractComboBox.TabIndex = 34
        Me.contractComboBox.Visible = False
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 159)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(51, 13)
        Me.Label12.TabIndex = 33
        Me.Label12.Text = "Договор"
        Me.Label12.Visible = False
        '
        'partnerComboBox
        '
        Me.partnerComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.partnerComboBox.FormattingEnabled = True
        Me.partnerComboBox.Location = New System.Drawing.Point(9, 128)
        Me.partnerComboBox.Name = "partnerComboBox"
        Me.partnerComboBox.Size = New System.Drawing.Size(223, 21)
        Me.partnerComboBox.TabIndex = 32
        Me.partnerComboBox.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 112)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(50, 13)
        Me.Label6.TabIndex = 31
        Me.Label6.Text = "Партнер"
        Me.Label6.Visible = False
        '
        'changeMarketUserPasswordButton
        '
        Me.changeMarketUserPasswordButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeMarketUserPasswordButton.BackgroundImage = My.Resources.Resources.key_vert_22x22
        Me.changeMarketUserPasswordButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeMarketUserPasswordButton.Enabled = False
        Me.changeMarketUserPasswordButton.Location = New System.Drawing.Point(492, 20)
        Me.changeMarketUserPasswordButton.Name = "changeMarketUserPasswordButton"
        Me.changeMarketUserPasswordButton.Size = New System.Drawing.Size(39, 31)
        Me.changeMarketUserPasswordButton.TabIndex = 30
        Me.changeMarketUserPasswordButton.UseVisualStyleBackColor = True
        '
        'marketUserComboBox
        '
        Me.marketUserComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.marketUserComboBox.FormattingEnabled = True
        Me.marketUserComboBox.Location = New System.Drawing.Point(265, 26)
        Me.marketUserComboBox.Name = "marketUserComboBox"
        Me.marketUserComboBox.Size = New System.Drawing.Size(221, 21)
        Me.marketUserComboBox.TabIndex = 29
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(262, 9)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(130, 13)
        Me.Label7.TabIndex = 28
        Me.Label7.Text = "Пользователь Маркета:"
        '
        'exchangeActiveCheckBox
        '
        Me.exchangeActiveCheckBox.AutoSize = True
        Me.exchangeActiveCheckBox.Location = New System.Drawing.Point(9, 386)
        Me.exchangeActiveCheckBox.Name = "exchangeActiveCheckBox"
        Me.exchangeActiveCheckBox.Size = New System.Drawing.Size(106, 17)
        Me.exchangeActiveCheckBox.TabIndex = 17
        Me.exchangeActiveCheckBox.Text = "Обмен включен"
        Me.exchangeActiveCheckBox.UseVisualStyleBackColor = True
        '
        'syncFolderPathTextBox
        '
        Me.syncFolderPathTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.syncFolderPathTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.syncFolderPathTextBox.Location = New System.Drawing.Point(9, 81)
        Me.syncFolderPathTextBox.Name = "syncFolderPathTextBox"
        Me.syncFolderPathTextBox.ReadOnly = True
        Me.syncFolderPathTextBox.Size = New System.Drawing.Size(477, 20)
        Me.syncFolderPathTextBox.TabIndex = 14
        Me.syncFolderPathTextBox.Tag = "9"
        Me.syncFolderPathTextBox.Visible = False
        '
        'syncFolderPathBrowseButton
        '
        Me.syncFolderPathBrowseButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.syncFolderPathBrowseButton.BackColor = System.Drawing.SystemColors.Control
        Me.syncFolderPathBrowseButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.syncFolderPathBrowseButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.syncFolderPathBrowseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.syncFolderPathBrowseButton.Location = New System.Drawing.Point(492, 80)
        Me.syncFolderPathBrowseButton.Name = "syncFolderPathBrowseButton"
        Me.syncFolderPathBrowseButton.Size = New System.Drawing.Size(39, 22)
        Me.syncFolderPathBrowseButton.TabIndex = 15
        Me.syncFolderPathBrowseButton.Text = "..."
        Me.syncFolderPathBrowseButton.UseVisualStyleBackColor = True
        Me.syncFolderPathBrowseButton.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label2.Location = New System.Drawing.Point(6, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(211, 13)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "Путь к папке с файлами синхронизации"
        Me.Label2.Visible = False
        '
        'exportTabPage
        '
        Me.exportTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.exportTabPage.Controls.Add(Me.fileOpenButton)
        Me.exportTabPage.Controls.Add(Me.deleteExportScheduleButton)
        Me.exportTabPage.Controls.Add(Me.editExportScheduleButton)
        Me.exportTabPage.Controls.Add(Me.addExportScheduleButton)
        Me.exportTabPage.Controls.Add(Me.lastExportTimeLabel)
        Me.exportTabPage.Controls.Add(Me.Label10)
        Me.exportTabPage.Controls.Add(Me.ExportSchedulesDataGridView)
        Me.exportTabPage.Controls.Add(Me.exportNowButton)
        Me.exportTabPage.Location = New System.Drawing.Point(4, 22)
        Me.exportTabPage.Name = "exportTabPage"
        Me.exportTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.exportTabPage.Size = New System.Drawing.Size(536, 415)
        Me.exportTabPage.TabIndex = 1
        Me.exportTabPage.Text = "Экспорт из Маркета"
        '
        'fileOpenButton
        '
        Me.fileOpenButton.Image = My.Resources.Resources.openHS
        Me.fileOpenButton.Location = New System.Drawing.Point(8, 386)
        Me.fileOpenButton.Name = "fileOpenButton"
        Me.fileOpenButton.Size = New System.Drawing.Size(33, 23)
        Me.fileOpenButton.TabIndex = 61
        Me.ToolTip1.SetToolTip(Me.fileOpenButton, "Показать в папке")
        Me.fileOpenButton.UseVisualStyleBackColor = True
        '
        'deleteExportScheduleButton
        '
        Me.deleteExportScheduleButton.BackColor = System.Drawing.SystemColors.Control
        Me.deleteExportScheduleButton.Location = New System.Drawing.Point(380, 333)
        Me.deleteExportScheduleButton.Name = "deleteExportScheduleButton"
        Me.deleteExportScheduleButton.Size = New System.Drawing.Size(150, 23)
        Me.deleteExportScheduleButton.TabIndex = 60
        Me.deleteExportScheduleButton.Text = "Удалить Схему"
        Me.deleteExportScheduleButton.UseVisualStyleBackColor = True
        '
        'editExportScheduleButton
        '
        Me.editExportScheduleButton.BackColor = System.Drawing.SystemColors.Control
        Me.editExportScheduleButton.Location = New System.Drawing.Point(190, 333)
        Me.editExportScheduleButton.Name = "editExportScheduleButton"
        Me.editExportScheduleButton.Size = New System.Drawing.Size(150, 23)
        Me.editExportScheduleButton.TabIndex = 59
        Me.editExportScheduleButton.Text = "Изменить схему"
        Me.editExportScheduleButton.UseVisualStyleBackColor = True
        '
        'addExportScheduleButton
        '
        Me.addExportScheduleButton.BackColor = System.Drawing.SystemColors.Control
        Me.addExportScheduleButton.Location = New System.Drawing.Point(8, 333)
        Me.addExportScheduleButton.Name = "addExportScheduleButton"
        Me.addExportScheduleButton.Size = New System.Drawing.Size(150, 23)
        Me.addExportScheduleButton.TabIndex = 58
        Me.addExportScheduleButton.Text = "Добавить схему"
        Me.addExportScheduleButton.UseVisualStyleBackColor = True
        '
        'lastExportTimeLabel
        '
        Me.lastExportTimeLabel.Location = New System.Drawing.Point(280, 357)
        Me.lastExportTimeLabel.Name = "lastExportTimeLabel"
        Me.lastExportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastExportTimeLabel.TabIndex = 53
        Me.lastExportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 357)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(267, 23)
        Me.Label10.TabIndex = 52
        Me.Label10.Text = "Время последнего 'Экспорта':"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ExportSchedulesDataGridView
        '
        Me.ExportSchedulesDataGridView.AllowUserToAddRows = False
        Me.ExportSchedulesDataGridView.AllowUserToDeleteRows = False
        Me.ExportSchedulesDataGridView.AllowUserToResizeRows = False
        Me.ExportSchedulesDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ExportSchedulesDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ExportSchemaNameColumn, Me.ExportScheduleColumn})
        Me.ExportSchedulesDataGridView.ContextMenuStrip = Me.schedulesContextMenu
        Me.ExportSchedulesDataGridView.Location = New System.Drawing.Point(8, 7)
        Me.ExportSchedulesDataGridView.Name = "ExportSchedulesDataGridView"
        Me.ExportSchedulesDataGridView.ReadOnly = True
        Me.ExportSchedulesDataGridView.RowHeadersVisible = False
        Me.ExportSchedulesDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ExportSchedulesDataGridView.Size = New System.Drawing.Size(522, 320)
        Me.ExportSchedulesDataGridView.TabIndex = 51
        '
        'ExportSchemaNameColumn
        '
        Me.ExportSchemaNameColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ExportSchemaNameColumn.DataPropertyName = "LinkedSchemaName"
        Me.ExportSchemaNameColumn.HeaderText = "Схема"
        Me.ExportSchemaNameColumn.Name = "ExportSchemaNameColumn"
        Me.ExportSchemaNameColumn.ReadOnly = True
        Me.ExportSchemaNameColumn.Width = 64
        '
        'ExportScheduleColumn
        '
        Me.ExportScheduleColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ExportScheduleColumn.DataPropertyName = "ScheduleTextDescription"
        Me.ExportScheduleColumn.HeaderText = "Расписание"
        Me.ExportScheduleColumn.Name = "ExportScheduleColumn"
        Me.ExportScheduleColumn.ReadOnly = True
        Me.ExportScheduleColumn.Width = 93
        '
        'schedulesContextMenu
        '
        Me.schedulesContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ДобавитьToolStripMenuItem, Me.ИзменитьToolStripMenuItem, Me.УдалитьToolStripMenuItem})
        Me.schedulesContextMenu.Name = "ExportSchedulesContextMenu"
        Me.schedulesContextMenu.Size = New System.Drawing.Size(129, 70)
        '
        'ДобавитьToolStripMenuItem
        '
        Me.ДобавитьToolStripMenuItem.Name = "ДобавитьToolStripMenuItem"
        Me.ДобавитьToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.ДобавитьToolStripMenuItem.Text = "Добавить"
        '
        'ИзменитьToolStripMenuItem
        '
        Me.ИзменитьToolStripMenuItem.Name = "ИзменитьToolStripMenuItem"
        Me.ИзменитьToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.ИзменитьToolStripMenuItem.Text = "Изменить"
        '
        'УдалитьToolStripMenuItem
        '
        Me.УдалитьToolStripMenuItem.Name = "УдалитьToolStripMenuItem"
        Me.УдалитьToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.УдалитьToolStripMenuItem.Text = "Удалить"
        '
        'exportNowButton
        '
        Me.exportNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.exportNowButton.Location = New System.Drawing.Point(378, 386)
        Me.exportNowButton.Name = "exportNowButton"
        Me.exportNowButton.Size = New System.Drawing.Size(150, 23)
        Me.exportNowButton.TabIndex = 13
        Me.exportNowButton.Text = "Экспортировать сейчас"
        Me.exportNowButton.UseVisualStyleBackColor = True
        '
        'importTabPage
        '
        Me.importTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.importTabPage.Controls.Add(Me.importDatePicker)
        Me.importTabPage.Controls.Add(Me.importFileOpenButton)
        Me.importTabPage.Controls.Add(Me.deleteImportScheduleButton)
        Me.importTabPage.Controls.Add(Me.editImportScheduleButton)
        Me.importTabPage.Controls.Add(Me.addImportScheduleButton)
        Me.importTabPage.Controls.Add(Me.ImportSchedulesDataGridView)
        Me.importTabPage.Controls.Add(Me.Label18)
        Me.importTabPage.Controls.Add(Me.depthDeleteOldDocsNumericUpDown)
        Me.importTabPage.Controls.Add(Me.importForDateCheckBox)
        Me.importTabPage.Controls.Add(Me.deleteOldDocsCheckBox)
        Me.importTabPage.Controls.Add(Me.lastImportTimeLabel)
        Me.importTabPage.Controls.Add(Me.Label17)
        Me.importTabPage.Controls.Add(Me.Label14)
        Me.importTabPage.Controls.Add(Me.importNowButton)
        Me.importTabPage.Location = New System.Drawing.Point(4, 22)
        Me.importTabPage.Name = "importTabPage"
        Me.importTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.importTabPage.Size = New System.Drawing.Size(536, 415)
        Me.importTabPage.TabIndex = 2
        Me.importTabPage.Text = "Импорт в Маркет"
        '
        'importDatePicker
        '
        Me.importDatePicker.Location = New System.Drawing.Point(174, 389)
        Me.importDatePicker.Name = "importDatePicker"
        Me.importDatePicker.Size = New System.Drawing.Size(200, 20)
        Me.importDatePicker.TabIndex = 63
        Me.importDatePicker.Visible = False
        '
        'importFileOpenButton
        '
        Me.importFileOpenButton.Image = My.Resources.Resources.openHS
        Me.importFileOpenButton.Location = New System.Drawing.Point(8, 386)
        Me.importFileOpenButton.Name = "importFileOpenButton"
        Me.importFileOpenButton.Size = New System.Drawing.Size(33, 23)
        Me.importFileOpenButton.TabIndex = 62
        Me.ToolTip1.SetToolTip(Me.importFileOpenButton, "Показать в папке")
        Me.importFileOpenButton.UseVisualStyleBackColor = True
        '
        'deleteImportScheduleButton
        '
        Me.deleteImportScheduleButton.BackColor = System.Drawing.SystemColors.Control
        Me.deleteImportScheduleButton.Location = New System.Drawing.Point(380, 301)
        Me.deleteImportScheduleButton.Name = "deleteImportScheduleButton"
        Me.deleteImportScheduleButton.Size = New System.Drawing.Size(150, 23)
        Me.deleteImportScheduleButton.TabIndex = 57
        Me.deleteImportScheduleButton.Text = "Удалить Схему"
        Me.deleteImportScheduleButton.UseVisualStyleBackColor = True
        '
        'editImportScheduleButton
        '
        Me.editImportScheduleButton.BackColor = System.Drawing.SystemColors.Control
        Me.editImportScheduleButton.Location = New System.Drawing.Point(190, 301)
        Me.editImportScheduleButton.Name = "editImportScheduleButton"
        Me.editImportScheduleButton.Size = New System.Drawing.Size(150, 23)
        Me.editImportScheduleButton.TabIndex = 57
        Me.editImportScheduleButton.Text = "Изменить схему"
        Me.editImportScheduleButton.UseVisualStyleBackColor = True
        '
        'addImportScheduleButton
        '
        Me.addImportScheduleButton.BackColor = System.Drawing.SystemColors.Control
        Me.addImportScheduleButton.Location = New System.Drawing.Point(8, 301)
        Me.addImportScheduleButton.Name = "addImportScheduleButton"
        Me.addImportScheduleButton.Size = New System.Drawing.Size(150, 23)
        Me.addImportScheduleButton.TabIndex = 57
        Me.addImportScheduleButton.Text = "Добавить схему"
        Me.addImportScheduleButton.UseVisualStyleBackColor = True
        '
        'ImportSchedulesDataGridView
        '
        Me.ImportSchedulesDataGridView.AllowUserToAddRows = False
        Me.ImportSchedulesDataGridView.AllowUserToDeleteRows = False
        Me.ImportSchedulesDataGridView.AllowUserToResizeRows = False
        Me.ImportSchedulesDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ImportSchedulesDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ImportSchemaNameColumn, Me.ImportSchedule})
        Me.ImportSchedulesDataGridView.ContextMenuStrip = Me.schedulesContextMenu
        Me.ImportSchedulesDataGridView.Location = New System.Drawing.Point(8, 7)
        Me.ImportSchedulesDataGridView.Name = "ImportSchedulesDataGridView"
        Me.ImportSchedulesDataGridView.ReadOnly = True
        Me.ImportSchedulesDataGridView.RowHeadersVisible = False
        Me.ImportSchedulesDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ImportSchedulesDataGridView.Size = New System.Drawing.Size(522, 288)
        Me.ImportSchedulesDataGridView.TabIndex = 56
        '
        'ImportSchemaNameColumn
        '
        Me.ImportSchemaNameColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ImportSchemaNameColumn.DataPropertyName = "LinkedSchemaName"
        Me.ImportSchemaNameColumn.HeaderText = "Схема"
        Me.ImportSchemaNameColumn.Name = "ImportSchemaNameColumn"
        Me.ImportSchemaNameColumn.ReadOnly = True
        Me.ImportSchemaNameColumn.Width = 64
        '
        'ImportSchedule
        '
        Me.ImportSchedule.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ImportSchedule.DataPropertyName = "ScheduleTextDescription"
        Me.ImportSchedule.HeaderText = "Расписание"
        Me.ImportSchedule.Name = "ImportSchedule"
        Me.ImportSchedule.ReadOnly = True
        Me.ImportSchedule.Width = 93
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(231, 357)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(31, 13)
        Me.Label18.TabIndex = 24
        Me.Label18.Text = "дней"
        '
        'depthDeleteOldDocsNumericUpDown
        '
        Me.depthDeleteOldDocsNumericUpDown.Location = New System.Drawing.Point(184, 354)
        Me.depthDeleteOldDocsNumericUpDown.Maximum = New Decimal(New Integer() {356, 0, 0, 0})
        Me.depthDeleteOldDocsNumericUpDown.Name = "depthDeleteOldDocsNumericUpDown"
        Me.depthDeleteOldDocsNumericUpDown.Size = New System.Drawing.Size(40, 20)
        Me.depthDeleteOldDocsNumericUpDown.TabIndex = 23
        '
        'importForDateCheckBox
        '
        Me.importForDateCheckBox.AutoSize = True
        Me.importForDateCheckBox.Location = New System.Drawing.Point(105, 390)
        Me.importForDateCheckBox.Name = "importForDateCheckBox"
        Me.importForDateCheckBox.Size = New System.Drawing.Size(63, 17)
        Me.importForDateCheckBox.TabIndex = 22
        Me.importForDateCheckBox.Text = "за дату"
        Me.importForDateCheckBox.UseVisualStyleBackColor = True
        Me.importForDateCheckBox.Visible = False
        '
        'deleteOldDocsCheckBox
        '
        Me.deleteOldDocsCheckBox.AutoSize = True
        Me.deleteOldDocsCheckBox.Location = New System.Drawing.Point(10, 355)
        Me.deleteOldDocsCheckBox.Name = "deleteOldDocsCheckBox"
        Me.deleteOldDocsCheckBox.Size = New System.Drawing.Size(171, 17)
        Me.deleteOldDocsCheckBox.TabIndex = 22
        Me.deleteOldDocsCheckBox.Text = "Удалять документы старше:"
        Me.deleteOldDocsCheckBox.UseVisualStyleBackColor = True
        '
        'lastImportTimeLabel
        '
        Me.lastImportTimeLabel.Location = New System.Drawing.Point(279, 327)
        Me.lastImportTimeLabel.Name = "lastImportTimeLabel"
        Me.lastImportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastImportTimeLabel.TabIndex = 21
        Me.lastImportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(8, 327)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(267, 23)
        Me.Label17.TabIndex = 20
        Me.Label17.Text = "Время последнего 'Импорта':"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label14
        '
        Me.Label14.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label14.Location = New System.Drawing.Point(11, 350)
        Me.Label14.Margin = New System.Windows.Forms.Padding(18, 0, 18, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(521, 2)
        Me.Label14.TabIndex = 19
        '
        'importNowButton
        '
        Me.importNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.importNowButton.Location = New System.Drawing.Point(380, 386)
        Me.importNowButton.Name = "importNowButton"
        Me.importNowButton.Size = New System.Drawing.Size(150, 23)
        Me.importNowButton.TabIndex = 17
        Me.importNowButton.Text = "Импортировать сейчас"
        Me.importNowButton.UseVisualStyleBackColor = True
        '
        'changeButton
        '
        Me.changeButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeButton.Location = New System.Drawing.Point(188, 512)
        Me.changeButton.Name = "changeButton"
        Me.changeButton.Size = New System.Drawing.Size(75, 23)
        Me.changeButton.TabIndex = 9
        Me.changeButton.Text = "Изменить"
        Me.changeButton.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 7
        '
        'LastExchangeTimeUpdateTimer
        '
        Me.LastExchangeTimeUpdateTimer.Enabled = True
        Me.LastExchangeTimeUpdateTimer.Interval = 10000
        '
        'TryCountLabel
        '
        Me.TryCountLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TryCountLabel.AutoSize = True
        Me.TryCountLabel.Location = New System.Drawing.Point(514, 517)
        Me.TryCountLabel.Name = "TryCountLabel"
        Me.TryCountLabel.Size = New System.Drawing.Size(0, 13)
        Me.TryCountLabel.TabIndex = 11
        Me.TryCountLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'MarketExchangeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(546, 540)
        Me.ControlBox = False
        Me.Controls.Add(Me.TryCountLabel)
        Me.Controls.Add(Me.cancelEditButton)
        Me.Controls.Add(Me.exchangeTabControl)
        Me.Controls.Add(Me.changeButton)
        Me.Controls.Add(Me.Panel1)
        Me.KeyPreview = True
        Me.Name = "MarketExchangeForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "MarketExchangeForm"
        Me.exchangeTabControl.ResumeLayout(False)
        Me.commonTabPage.ResumeLayout(False)
        Me.commonTabPage.PerformLayout()
        Me.exportTabPage.ResumeLayout(False)
        CType(Me.ExportSchedulesDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.schedulesContextMenu.ResumeLayout(False)
        Me.importTabPage.ResumeLayout(False)
        Me.importTabPage.PerformLayout()
        CType(Me.ImportSchedulesDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.depthDeleteOldDocsNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cancelEditButton As System.Windows.Forms.Button
    Friend WithEvents exchangeTabControl As System.Windows.Forms.TabControl
    Friend WithEvents commonTabPage As System.Windows.Forms.TabPage
    Friend WithEvents SenderIdLabel As System.Windows.Forms.Label
    Friend WithEvents contractComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents partnerComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents changeMarketUserPasswordButton As System.Windows.Forms.Button
    Friend WithEvents marketUserComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents exchangeActiveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents syncFolderPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents syncFolderPathBrowseButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents exportTabPage As System.Windows.Forms.TabPage
    Friend WithEvents exportNowButton As System.Windows.Forms.Button
    Friend WithEvents importTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents depthDeleteOldDocsNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents deleteOldDocsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents lastImportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents importNowButton As System.Windows.Forms.Button
    Friend WithEvents changeButton As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents schemaNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents decimalSeparatorComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents folderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ImportSchedulesDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents lastExportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents schedulesContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ДобавитьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ИзменитьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents УдалитьToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportSchedulesDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents ExportSchemaNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ExportScheduleColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ImportSchemaNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ImportSchedule As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents deleteExportScheduleButton As System.Windows.Forms.Button
    Friend WithEvents editExportScheduleButton As System.Windows.Forms.Button
    Friend WithEvents addExportScheduleButton As System.Windows.Forms.Button
    Friend WithEvents deleteImportScheduleButton As System.Windows.Forms.Button
    Friend WithEvents editImportScheduleButton As System.Windows.Forms.Button
    Friend WithEvents addImportScheduleButton As System.Windows.Forms.Button
    Friend WithEvents LastExchangeTimeUpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents TryCountLabel As System.Windows.Forms.Label
    Friend WithEvents fileOpenButton As System.Windows.Forms.Button
    Friend WithEvents importFileOpenButton As System.Windows.Forms.Button
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents WebServiceUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents WebServiceLoginTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents WebServicePasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents EmailSettingsButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents EmailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents importDatePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents importForDateCheckBox As System.Windows.Forms.CheckBox
End Class
