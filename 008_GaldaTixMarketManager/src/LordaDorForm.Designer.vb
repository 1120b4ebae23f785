<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LordaDorForm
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
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lordaDorTabControl = New System.Windows.Forms.TabControl
        Me.commonTabPage = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.emailSslEnabledCheckBox = New System.Windows.Forms.CheckBox
        Me.emailSmtpPortUpDown = New System.Windows.Forms.NumericUpDown
        Me.Label24 = New System.Windows.Forms.Label
        Me.emailLoginTextBox = New System.Windows.Forms.TextBox
        Me.Label23 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.emailSmtpServerTextBox = New System.Windows.Forms.TextBox
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.emailPasswordTextBox = New System.Windows.Forms.TextBox
        Me.emailSenderAddressTextBox = New System.Windows.Forms.TextBox
        Me.SenderIdLabel = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.emailAddressTextBox = New System.Windows.Forms.TextBox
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
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.depthOfFullExportNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me.filterComboBox = New System.Windows.Forms.ComboBox
        Me.changeFilterButton = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.lastRestExportTimeLabel = New System.Windows.Forms.Label
        Me.exportNowTypeComboBox = New System.Windows.Forms.ComboBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.lastFullExportTimeLabel = New System.Windows.Forms.Label
        Me.exportNowButton = New System.Windows.Forms.Button
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.exportRestScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl
        Me.exportScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl
        Me.importTabPage = New System.Windows.Forms.TabPage
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.proxyPortNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me.Label28 = New System.Windows.Forms.Label
        Me.proxyLoginTextBox = New System.Windows.Forms.TextBox
        Me.Label29 = New System.Windows.Forms.Label
        Me.Label30 = New System.Windows.Forms.Label
        Me.proxyHostTextBox = New System.Windows.Forms.TextBox
        Me.Label31 = New System.Windows.Forms.Label
        Me.proxyPasswordTextBox = New System.Windows.Forms.TextBox
        Me.Label27 = New System.Windows.Forms.Label
        Me.importWebServiceUrlTextBox = New System.Windows.Forms.TextBox
        Me.Label25 = New System.Windows.Forms.Label
        Me.importLoginTextBox = New System.Windows.Forms.TextBox
        Me.Label26 = New System.Windows.Forms.Label
        Me.importPasswordTextBox = New System.Windows.Forms.TextBox
        Me.Label18 = New System.Windows.Forms.Label
        Me.depthDeleteOldDocsNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me.deleteOldDocsCheckBox = New System.Windows.Forms.CheckBox
        Me.lastImportTimeLabel = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.importNowButton = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.importScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl
        Me.cancelEditButton = New System.Windows.Forms.Button
        Me.changeButton = New System.Windows.Forms.Button
        Me.updateLastImportExportTimeTimer = New System.Windows.Forms.Timer(Me.components)
        Me.folderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lordaDorTabControl.SuspendLayout()
        Me.commonTabPage.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.emailSmtpPortUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.exportTabPage.SuspendLayout()
        CType(Me.depthOfFullExportNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.importTabPage.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.proxyPortNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.depthDeleteOldDocsNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 2
        '
        'lordaDorTabControl
        '
        Me.lordaDorTabControl.Controls.Add(Me.commonTabPage)
        Me.lordaDorTabControl.Controls.Add(Me.exportTabPage)
        Me.lordaDorTabControl.Controls.Add(Me.importTabPage)
        Me.lordaDorTabControl.Location = New System.Drawing.Point(0, 59)
        Me.lordaDorTabControl.Name = "lordaDorTabControl"
        Me.lordaDorTabControl.SelectedIndex = 0
        Me.lordaDorTabControl.Size = New System.Drawing.Size(544, 441)
        Me.lordaDorTabControl.TabIndex = 3
        '
        'commonTabPage
        '
        Me.commonTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.commonTabPage.Controls.Add(Me.GroupBox1)
        Me.commonTabPage.Controls.Add(Me.SenderIdLabel)
        Me.commonTabPage.Controls.Add(Me.Label21)
        Me.commonTabPage.Controls.Add(Me.emailAddressTextBox)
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
        Me.GroupBox1.Location = New System.Drawing.Point(250, 121)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(280, 223)
        Me.GroupBox1.TabIndex = 42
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
        Me.ToolTip1.SetToolTip(Me.emailLoginTextBox, "Оставьте пустым, если авторизация не нужна")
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
        'SenderIdLabel
        '
        Me.SenderIdLabel.AutoSize = True
        Me.SenderIdLabel.Location = New System.Drawing.Point(8, 291)
        Me.SenderIdLabel.Name = "SenderIdLabel"
        Me.SenderIdLabel.Size = New System.Drawing.Size(64, 13)
        Me.SenderIdLabel.TabIndex = 41
        Me.SenderIdLabel.Text = "Sender ID : "
        Me.ToolTip1.SetToolTip(Me.SenderIdLabel, """Партнерский код нашей фирмы"" в договоре")
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(6, 144)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(179, 13)
        Me.Label21.TabIndex = 40
        Me.Label21.Text = "E-Mail ящик для отправки отчетов"
        '
        'emailAddressTextBox
        '
        Me.emailAddressTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.emailAddressTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.emailAddressTextBox.Location = New System.Drawing.Point(9, 161)
        Me.emailAddressTextBox.Name = "emailAddressTextBox"
        Me.emailAddressTextBox.Size = New System.Drawing.Size(223, 20)
        Me.emailAddressTextBox.TabIndex = 39
        Me.emailAddressTextBox.Tag = "9"
        '
        'contractComboBox
        '
        Me.contractComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.contractComboBox.FormattingEnabled = True
        Me.contractComboBox.Location = New System.Drawing.Point(11, 251)
        Me.contractComboBox.Name = "contractComboBox"
        Me.contractComboBox.Size = New System.Drawing.Size(223, 21)
        Me.contractComboBox.TabIndex = 34
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(8, 234)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(51, 13)
        Me.Label12.TabIndex = 33
        Me.Label12.Text = "Договор"
        '
        'partnerComboBox
        '
        Me.partnerComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.partnerComboBox.FormattingEnabled = True
        Me.partnerComboBox.Location = New System.Drawing.Point(9, 204)
        Me.partnerComboBox.Name = "partnerComboBox"
        Me.partnerComboBox.Size = New System.Drawing.Size(223, 21)
        Me.partnerComboBox.TabIndex = 32
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 187)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(50, 13)
        Me.Label6.TabIndex = 31
        Me.Label6.Text = "Партнер"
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
        '
        'exportTabPage
        '
        Me.exportTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.exportTabPage.Controls.Add(Me.Label5)
        Me.exportTabPage.Controls.Add(Me.Label4)
        Me.exportTabPage.Controls.Add(Me.depthOfFullExportNumericUpDown)
        Me.exportTabPage.Controls.Add(Me.filterComboBox)
        Me.exportTabPage.Controls.Add(Me.changeFilterButton)
        Me.exportTabPage.Controls.Add(Me.Label3)
        Me.exportTabPage.Controls.Add(Me.lastRestExportTimeLabel)
        Me.exportTabPage.Controls.Add(Me.exportNowTypeComboBox)
        Me.exportTabPage.Controls.Add(Me.Label15)
        Me.exportTabPage.Controls.Add(Me.Label13)
        Me.exportTabPage.Controls.Add(Me.Label10)
        Me.exportTabPage.Controls.Add(Me.lastFullExportTimeLabel)
        Me.exportTabPage.Controls.Add(Me.exportNowButton)
        Me.exportTabPage.Controls.Add(Me.Label16)
        Me.exportTabPage.Controls.Add(Me.Label11)
        Me.exportTabPage.Controls.Add(Me.Label8)
        Me.exportTabPage.Controls.Add(Me.exportRestScheduleControl)
        Me.exportTabPage.Controls.Add(Me.exportScheduleControl)
        Me.exportTabPage.Location = New System.Drawing.Point(4, 22)
        Me.exportTabPage.Name = "exportTabPage"
        Me.exportTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.exportTabPage.Size = New System.Drawing.Size(536, 415)
        Me.exportTabPage.TabIndex = 1
        Me.exportTabPage.Text = "Экспорт из Маркета"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(275, 103)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(170, 13)
        Me.Label5.TabIndex = 27
        Me.Label5.Text = "Период полной выгрузки в днях"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(497, 103)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(31, 13)
        Me.Label4.TabIndex = 26
        Me.Label4.Text = "дней"
        '
        'depthOfFullExportNumericUpDown
        '
        Me.depthOfFullExportNumericUpDown.Location = New System.Drawing.Point(454, 101)
        Me.depthOfFullExportNumericUpDown.Maximum = New Decimal(New Integer() {366, 0, 0, 0})
        Me.depthOfFullExportNumericUpDown.Name = "depthOfFullExportNumericUpDown"
        Me.depthOfFullExportNumericUpDown.Size = New System.Drawing.Size(37, 20)
        Me.depthOfFullExportNumericUpDown.TabIndex = 25
        '
        'filterComboBox
        '
        Me.filterComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.filterComboBox.FormattingEnabled = True
        Me.filterComboBox.Location = New System.Drawing.Point(64, 315)
        Me.filterComboBox.Name = "filterComboBox"
        Me.filterComboBox.Size = New System.Drawing.Size(396, 21)
        Me.filterComboBox.TabIndex = 21
        '
        'changeFilterButton
        '
        Me.changeFilterButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeFilterButton.BackgroundImage = My.Resources.Resources.Фильтр22х22
        Me.changeFilterButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeFilterButton.Location = New System.Drawing.Point(466, 309)
        Me.changeFilterButton.Name = "changeFilterButton"
        Me.changeFilterButton.Size = New System.Drawing.Size(62, 31)
        Me.changeFilterButton.TabIndex = 22
        Me.changeFilterButton.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 318)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "Фильтр"
        '
        'lastRestExportTimeLabel
        '
        Me.lastRestExportTimeLabel.Location = New System.Drawing.Point(268, 273)
        Me.lastRestExportTimeLabel.Name = "lastRestExportTimeLabel"
        Me.lastRestExportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastRestExportTimeLabel.TabIndex = 20
        Me.lastRestExportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'exportNowTypeComboBox
        '
        Me.exportNowTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.exportNowTypeComboBox.FormattingEnabled = True
        Me.exportNowTypeComboBox.Items.AddRange(New Object() {"Полный экспорт", "Товарные остатки"})
        Me.exportNowTypeComboBox.Location = New System.Drawing.Point(64, 386)
        Me.exportNowTypeComboBox.Name = "exportNowTypeComboBox"
        Me.exportNowTypeComboBox.Size = New System.Drawing.Size(310, 21)
        Me.exportNowTypeComboBox.TabIndex = 19
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(8, 273)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(265, 23)
        Me.Label15.TabIndex = 18
        Me.Label15.Text = "Время последнего экспорта 'Товарных остатков':"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label13
        '
        Me.Label13.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label13.Location = New System.Drawing.Point(8, 235)
        Me.Label13.Margin = New System.Windows.Forms.Padding(18, 0, 18, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(521, 2)
        Me.Label13.TabIndex = 17
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 134)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(221, 13)
        Me.Label10.TabIndex = 15
        Me.Label10.Text = "Расписание экспорта товарных остатков:"
        '
        'lastFullExportTimeLabel
        '
        Me.lastFullExportTimeLabel.Location = New System.Drawing.Point(268, 246)
        Me.lastFullExportTimeLabel.Name = "lastFullExportTimeLabel"
        Me.lastFullExportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastFullExportTimeLabel.TabIndex = 14
        Me.lastFullExportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'exportNowButton
        '
        Me.exportNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.exportNowButton.Location = New System.Drawing.Point(380, 386)
        Me.exportNowButton.Name = "exportNowButton"
        Me.exportNowButton.Size = New System.Drawing.Size(150, 23)
        Me.exportNowButton.TabIndex = 13
        Me.exportNowButton.Text = "Экспортировать сейчас"
        Me.exportNowButton.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(8, 246)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(267, 23)
        Me.Label16.TabIndex = 12
        Me.Label16.Text = "Время последнего 'Полного экспорта':"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label11
        '
        Me.Label11.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label11.Location = New System.Drawing.Point(8, 124)
        Me.Label11.Margin = New System.Windows.Forms.Padding(18, 0, 18, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(521, 2)
        Me.Label11.TabIndex = 11
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(5, 6)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(165, 13)
        Me.Label8.TabIndex = 1
        Me.Label8.Text = "Расписание полного экспорта:"
        '
        'exportRestScheduleControl
        '
        Me.exportRestScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.exportRestScheduleControl.EditorTitle = Nothing
        Me.exportRestScheduleControl.Location = New System.Drawing.Point(9, 150)
        Me.exportRestScheduleControl.Name = "exportRestScheduleControl"
        Me.exportRestScheduleControl.Size = New System.Drawing.Size(521, 70)
        Me.exportRestScheduleControl.TabIndex = 16
        '
        'exportScheduleControl
        '
        Me.exportScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.exportScheduleControl.EditorTitle = Nothing
        Me.exportScheduleControl.Location = New System.Drawing.Point(8, 22)
        Me.exportScheduleControl.Name = "exportScheduleControl"
        Me.exportScheduleControl.Size = New System.Drawing.Size(521, 70)
        Me.exportScheduleControl.TabIndex = 2
        '
        'importTabPage
        '
        Me.importTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.importTabPage.Controls.Add(Me.GroupBox2)
        Me.importTabPage.Controls.Add(Me.Label27)
        Me.importTabPage.Controls.Add(Me.importWebServiceUrlTextBox)
        Me.importTabPage.Controls.Add(Me.Label25)
        Me.importTabPage.Controls.Add(Me.importLoginTextBox)
        Me.importTabPage.Controls.Add(Me.Label26)
        Me.importTabPage.Controls.Add(Me.importPasswordTextBox)
        Me.importTabPage.Controls.Add(Me.Label18)
        Me.importTabPage.Controls.Add(Me.depthDeleteOldDocsNumericUpDown)
        Me.importTabPage.Controls.Add(Me.deleteOldDocsCheckBox)
        Me.importTabPage.Controls.Add(Me.lastImportTimeLabel)
        Me.importTabPage.Controls.Add(Me.Label17)
        Me.importTabPage.Controls.Add(Me.Label14)
        Me.importTabPage.Controls.Add(Me.importNowButton)
        Me.importTabPage.Controls.Add(Me.Label9)
        Me.importTabPage.Controls.Add(Me.importScheduleControl)
        Me.importTabPage.Location = New System.Drawing.Point(4, 22)
        Me.importTabPage.Name = "importTabPage"
        Me.importTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.importTabPage.Size = New System.Drawing.Size(536, 415)
        Me.importTabPage.TabIndex = 2
        Me.importTabPage.Text = "Импорт в Маркет"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.proxyPortNumericUpDown)
        Me.GroupBox2.Controls.Add(Me.Label28)
        Me.GroupBox2.Controls.Add(Me.proxyLoginTextBox)
        Me.GroupBox2.Controls.Add(Me.Label29)
        Me.GroupBox2.Controls.Add(Me.Label30)
        Me.GroupBox2.Controls.Add(Me.proxyHostTextBox)
        Me.GroupBox2.Controls.Add(Me.Label31)
        Me.GroupBox2.Controls.Add(Me.proxyPasswordTextBox)
        Me.GroupBox2.Location = New System.Drawing.Point(301, 223)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(229, 157)
        Me.GroupBox2.TabIndex = 55
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Прокси-Сервер"
        '
        'proxyPortNumericUpDown
        '
        Me.proxyPortNumericUpDown.Location = New System.Drawing.Point(160, 40)
        Me.proxyPortNumericUpDown.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.proxyPortNumericUpDown.Name = "proxyPortNumericUpDown"
        Me.proxyPortNumericUpDown.Size = New System.Drawing.Size(61, 20)
        Me.proxyPortNumericUpDown.TabIndex = 49
        Me.proxyPortNumericUpDown.Value = New Decimal(New Integer() {25, 0, 0, 0})
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(8, 67)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(38, 13)
        Me.Label28.TabIndex = 48
        Me.Label28.Text = "Логин"
        '
        'proxyLoginTextBox
        '
        Me.proxyLoginTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.proxyLoginTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.proxyLoginTextBox.Location = New System.Drawing.Point(11, 84)
        Me.proxyLoginTextBox.Name = "proxyLoginTextBox"
        Me.proxyLoginTextBox.Size = New System.Drawing.Size(210, 20)
        Me.proxyLoginTextBox.TabIndex = 47
        Me.proxyLoginTextBox.Tag = "9"
        Me.ToolTip1.SetToolTip(Me.proxyLoginTextBox, "Оставьте пустым, если авторизация не нужна")
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(157, 23)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(32, 13)
        Me.Label29.TabIndex = 46
        Me.Label29.Text = "Порт"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(8, 23)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(31, 13)
        Me.Label30.TabIndex = 44
        Me.Label30.Text = "Хост"
        '
        'proxyHostTextBox
        '
        Me.proxyHostTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.proxyHostTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.proxyHostTextBox.Location = New System.Drawing.Point(11, 40)
        Me.proxyHostTextBox.Name = "proxyHostTextBox"
        Me.proxyHostTextBox.Size = New System.Drawing.Size(143, 20)
        Me.proxyHostTextBox.TabIndex = 43
        Me.proxyHostTextBox.Tag = "9"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(8, 109)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(45, 13)
        Me.Label31.TabIndex = 42
        Me.Label31.Text = "Пароль"
        '
        'proxyPasswordTextBox
        '
        Me.proxyPasswordTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.proxyPasswordTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.proxyPasswordTextBox.Location = New System.Drawing.Point(11, 126)
        Me.proxyPasswordTextBox.Name = "proxyPasswordTextBox"
        Me.proxyPasswordTextBox.Size = New System.Drawing.Size(210, 20)
        Me.proxyPasswordTextBox.TabIndex = 40
        Me.proxyPasswordTextBox.Tag = "9"
        Me.proxyPasswordTextBox.Text = "password"
        Me.proxyPasswordTextBox.UseSystemPasswordChar = True
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(6, 227)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(111, 13)
        Me.Label27.TabIndex = 54
        Me.Label27.Text = "Адрес WEB сервиса"
        '
        'importWebServiceUrlTextBox
        '
        Me.importWebServiceUrlTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.importWebServiceUrlTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.importWebServiceUrlTextBox.Location = New System.Drawing.Point(8, 246)
        Me.importWebServiceUrlTextBox.Multiline = True
        Me.importWebServiceUrlTextBox.Name = "importWebServiceUrlTextBox"
        Me.importWebServiceUrlTextBox.Size = New System.Drawing.Size(287, 37)
        Me.importWebServiceUrlTextBox.TabIndex = 53
        Me.importWebServiceUrlTextBox.Tag = "9"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(6, 290)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(38, 13)
        Me.Label25.TabIndex = 52
        Me.Label25.Text = "Логин"
        '
        'importLoginTextBox
        '
        Me.importLoginTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.importLoginTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.importLoginTextBox.Location = New System.Drawing.Point(9, 307)
        Me.importLoginTextBox.Name = "importLoginTextBox"
        Me.importLoginTextBox.Size = New System.Drawing.Size(286, 20)
        Me.importLoginTextBox.TabIndex = 51
        Me.importLoginTextBox.Tag = "9"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(6, 332)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(45, 13)
        Me.Label26.TabIndex = 50
        Me.Label26.Text = "Пароль"
        '
        'importPasswordTextBox
        '
        Me.importPasswordTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.importPasswordTextBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.importPasswordTextBox.Location = New System.Drawing.Point(9, 349)
        Me.importPasswordTextBox.Name = "importPasswordTextBox"
        Me.importPasswordTextBox.Size = New System.Drawing.Size(286, 20)
        Me.importPasswordTextBox.TabIndex = 49
        Me.importPasswordTextBox.Tag = "9"
        Me.importPasswordTextBox.Text = "password"
        Me.importPasswordTextBox.UseSystemPasswordChar = True
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(232, 146)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(31, 13)
        Me.Label18.TabIndex = 24
        Me.Label18.Text = "дней"
        '
        'depthDeleteOldDocsNumericUpDown
        '
        Me.depthDeleteOldDocsNumericUpDown.Location = New System.Drawing.Point(188, 144)
        Me.depthDeleteOldDocsNumericUpDown.Maximum = New Decimal(New Integer() {356, 0, 0, 0})
        Me.depthDeleteOldDocsNumericUpDown.Name = "depthDeleteOldDocsNumericUpDown"
        Me.depthDeleteOldDocsNumericUpDown.Size = New System.Drawing.Size(37, 20)
        Me.depthDeleteOldDocsNumericUpDown.TabIndex = 23
        '
        'deleteOldDocsCheckBox
        '
        Me.deleteOldDocsCheckBox.AutoSize = True
        Me.deleteOldDocsCheckBox.Location = New System.Drawing.Point(11, 145)
        Me.deleteOldDocsCheckBox.Name = "deleteOldDocsCheckBox"
        Me.deleteOldDocsCheckBox.Size = New System.Drawing.Size(171, 17)
        Me.deleteOldDocsCheckBox.TabIndex = 22
        Me.deleteOldDocsCheckBox.Text = "Удалять документы старше:"
        Me.deleteOldDocsCheckBox.UseVisualStyleBackColor = True
        '
        'lastImportTimeLabel
        '
        Me.lastImportTimeLabel.Location = New System.Drawing.Point(280, 181)
        Me.lastImportTimeLabel.Name = "lastImportTimeLabel"
        Me.lastImportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastImportTimeLabel.TabIndex = 21
        Me.lastImportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(6, 181)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(267, 23)
        Me.Label17.TabIndex = 20
        Me.Label17.Text = "Время последнего 'Импорта':"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label14
        '
        Me.Label14.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label14.Location = New System.Drawing.Point(10, 174)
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
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 53)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(117, 13)
        Me.Label9.TabIndex = 18
        Me.Label9.Text = "Расписание импорта:"
        '
        'importScheduleControl
        '
        Me.importScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.importScheduleControl.EditorTitle = Nothing
        Me.importScheduleControl.Location = New System.Drawing.Point(9, 69)
        Me.importScheduleControl.Name = "importScheduleControl"
        Me.importScheduleControl.Size = New System.Drawing.Size(523, 70)
        Me.importScheduleControl.TabIndex = 16
        '
        'cancelEditButton
        '
        Me.cancelEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelEditButton.Location = New System.Drawing.Point(269, 511)
        Me.cancelEditButton.Name = "cancelEditButton"
        Me.cancelEditButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelEditButton.TabIndex = 6
        Me.cancelEditButton.Text = "Отмена"
        Me.cancelEditButton.UseVisualStyleBackColor = True
        '
        'changeButton
        '
        Me.changeButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeButton.Location = New System.Drawing.Point(188, 511)
        Me.changeButton.Name = "changeButton"
        Me.changeButton.Size = New System.Drawing.Size(75, 23)
        Me.changeButton.TabIndex = 5
        Me.changeButton.Text = "Изменить"
        Me.changeButton.UseVisualStyleBackColor = True
        '
        'updateLastImportExportTimeTimer
        '
        Me.updateLastImportExportTimeTimer.Enabled = True
        Me.updateLastImportExportTimeTimer.Interval = 10000
        '
        'LordaDorForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 541)
        Me.ControlBox = False
        Me.Controls.Add(Me.cancelEditButton)
        Me.Controls.Add(Me.lordaDorTabControl)
        Me.Controls.Add(Me.changeButton)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "LordaDorForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Обмен с Учетной Системой ""ВЕДК"""
        Me.lordaDorTabControl.ResumeLayout(False)
        Me.commonTabPage.ResumeLayout(False)
        Me.commonTabPage.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.emailSmtpPortUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.exportTabPage.ResumeLayout(False)
        Me.exportTabPage.PerformLayout()
        CType(Me.depthOfFullExportNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.importTabPage.ResumeLayout(False)
        Me.importTabPage.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.proxyPortNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.depthDeleteOldDocsNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lordaDorTabControl As System.Windows.Forms.TabControl
    Friend WithEvents commonTabPage As System.Windows.Forms.TabPage
    Friend WithEvents changeMarketUserPasswordButton As System.Windows.Forms.Button
    Friend WithEvents marketUserComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents exchangeActiveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents syncFolderPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents syncFolderPathBrowseButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents exportTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents depthOfFullExportNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents filterComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents changeFilterButton As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lastRestExportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents exportNowTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents exportRestScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lastFullExportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents exportNowButton As System.Windows.Forms.Button
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents exportScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents importTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents depthDeleteOldDocsNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents deleteOldDocsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents lastImportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents importNowButton As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents importScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents cancelEditButton As System.Windows.Forms.Button
    Friend WithEvents changeButton As System.Windows.Forms.Button
    Friend WithEvents updateLastImportExportTimeTimer As System.Windows.Forms.Timer
    Friend WithEvents folderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents contractComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents partnerComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents emailAddressTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SenderIdLabel As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents emailSmtpServerTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents emailPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents emailSenderAddressTextBox As System.Windows.Forms.TextBox
    Friend WithEvents emailSmtpPortUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents emailLoginTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents importLoginTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents importPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents emailSslEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents importWebServiceUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents proxyPortNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents proxyLoginTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents proxyHostTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents proxyPasswordTextBox As System.Windows.Forms.TextBox
End Class
