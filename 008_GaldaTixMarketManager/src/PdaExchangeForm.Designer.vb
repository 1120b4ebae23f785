<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PdaExchangeForm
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
        Me.pdaExchangeTabControl = New System.Windows.Forms.TabControl()
        Me.commonTabPage = New System.Windows.Forms.TabPage()
        Me.showPasswordCheckBox = New System.Windows.Forms.CheckBox()
        Me.exchangeActiveCheckBox = New System.Windows.Forms.CheckBox()
        Me.changeMarketUserPasswordButton = New System.Windows.Forms.Button()
        Me.marketUserComboBox = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.createMySqlTablesButton = New System.Windows.Forms.Button()
        Me.checkMySqlConnectionButton = New System.Windows.Forms.Button()
        Me.mySqlServerTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.mySqlPortNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.mySqlUserPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.mySqlUserNameTextBox = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.mySqlBaseNameTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.mySqlUrlTextBox = New System.Windows.Forms.TextBox()
        Me.exportTabPage = New System.Windows.Forms.TabPage()
        Me.lastFullExportTimeLabel = New System.Windows.Forms.Label()
        Me.lastRestExportTimeLabel = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.depthReportsNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.canExportReportsCheckBox = New System.Windows.Forms.CheckBox()
        Me.canExportTovarGroupsCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.exportNowTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.exportNowButton = New System.Windows.Forms.Button()
        Me.exportRestScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.exportScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.importTabPage = New System.Windows.Forms.TabPage()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.depthDeleteOldDocsNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.deleteOldDocsCheckBox = New System.Windows.Forms.CheckBox()
        Me.lastImportTimeLabel = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.importNowButton = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.importScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.changeButton = New System.Windows.Forms.Button()
        Me.cancelEditButton = New System.Windows.Forms.Button()
        Me.updateLastImportExportTimeTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pdaExchangeTabControl.SuspendLayout()
        Me.commonTabPage.SuspendLayout()
        CType(Me.mySqlPortNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.exportTabPage.SuspendLayout()
        CType(Me.depthReportsNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.importTabPage.SuspendLayout()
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
        'pdaExchangeTabControl
        '
        Me.pdaExchangeTabControl.Controls.Add(Me.commonTabPage)
        Me.pdaExchangeTabControl.Controls.Add(Me.exportTabPage)
        Me.pdaExchangeTabControl.Controls.Add(Me.importTabPage)
        Me.pdaExchangeTabControl.Location = New System.Drawing.Point(0, 60)
        Me.pdaExchangeTabControl.Name = "pdaExchangeTabControl"
        Me.pdaExchangeTabControl.SelectedIndex = 0
        Me.pdaExchangeTabControl.Size = New System.Drawing.Size(544, 445)
        Me.pdaExchangeTabControl.TabIndex = 1
        '
        'commonTabPage
        '
        Me.commonTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.commonTabPage.Controls.Add(Me.showPasswordCheckBox)
        Me.commonTabPage.Controls.Add(Me.exchangeActiveCheckBox)
        Me.commonTabPage.Controls.Add(Me.changeMarketUserPasswordButton)
        Me.commonTabPage.Controls.Add(Me.marketUserComboBox)
        Me.commonTabPage.Controls.Add(Me.Label7)
        Me.commonTabPage.Controls.Add(Me.createMySqlTablesButton)
        Me.commonTabPage.Controls.Add(Me.checkMySqlConnectionButton)
        Me.commonTabPage.Controls.Add(Me.mySqlServerTypeComboBox)
        Me.commonTabPage.Controls.Add(Me.Label4)
        Me.commonTabPage.Controls.Add(Me.mySqlPortNumericUpDown)
        Me.commonTabPage.Controls.Add(Me.Label6)
        Me.commonTabPage.Controls.Add(Me.mySqlUserPasswordTextBox)
        Me.commonTabPage.Controls.Add(Me.Label3)
        Me.commonTabPage.Controls.Add(Me.mySqlUserNameTextBox)
        Me.commonTabPage.Controls.Add(Me.Label5)
        Me.commonTabPage.Controls.Add(Me.Label2)
        Me.commonTabPage.Controls.Add(Me.mySqlBaseNameTextBox)
        Me.commonTabPage.Controls.Add(Me.Label1)
        Me.commonTabPage.Controls.Add(Me.mySqlUrlTextBox)
        Me.commonTabPage.Location = New System.Drawing.Point(4, 22)
        Me.commonTabPage.Name = "commonTabPage"
        Me.commonTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.commonTabPage.Size = New System.Drawing.Size(536, 419)
        Me.commonTabPage.TabIndex = 0
        Me.commonTabPage.Text = "Общие"
        '
        'showPasswordCheckBox
        '
        Me.showPasswordCheckBox.AutoSize = True
        Me.showPasswordCheckBox.Location = New System.Drawing.Point(416, 396)
        Me.showPasswordCheckBox.Name = "showPasswordCheckBox"
        Me.showPasswordCheckBox.Size = New System.Drawing.Size(114, 17)
        Me.showPasswordCheckBox.TabIndex = 9
        Me.showPasswordCheckBox.Text = "Показать пароль"
        Me.showPasswordCheckBox.UseVisualStyleBackColor = True
        '
        'exchangeActiveCheckBox
        '
        Me.exchangeActiveCheckBox.AutoSize = True
        Me.exchangeActiveCheckBox.Location = New System.Drawing.Point(9, 396)
        Me.exchangeActiveCheckBox.Name = "exchangeActiveCheckBox"
        Me.exchangeActiveCheckBox.Size = New System.Drawing.Size(106, 17)
        Me.exchangeActiveCheckBox.TabIndex = 8
        Me.exchangeActiveCheckBox.Text = "Обмен включен"
        Me.exchangeActiveCheckBox.UseVisualStyleBackColor = True
        '
        'changeMarketUserPasswordButton
        '
        Me.changeMarketUserPasswordButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeMarketUserPasswordButton.BackgroundImage = My.Resources.Resources.key_vert_22x22
        Me.changeMarketUserPasswordButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeMarketUserPasswordButton.Location = New System.Drawing.Point(493, 14)
        Me.changeMarketUserPasswordButton.Name = "changeMarketUserPasswordButton"
        Me.changeMarketUserPasswordButton.Size = New System.Drawing.Size(34, 31)
        Me.changeMarketUserPasswordButton.TabIndex = 8
        Me.changeMarketUserPasswordButton.UseVisualStyleBackColor = True
        '
        'marketUserComboBox
        '
        Me.marketUserComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.marketUserComboBox.FormattingEnabled = True
        Me.marketUserComboBox.Location = New System.Drawing.Point(301, 20)
        Me.marketUserComboBox.Name = "marketUserComboBox"
        Me.marketUserComboBox.Size = New System.Drawing.Size(186, 21)
        Me.marketUserComboBox.TabIndex = 7
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(298, 3)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(130, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Пользователь Маркета:"
        '
        'createMySqlTablesButton
        '
        Me.createMySqlTablesButton.BackColor = System.Drawing.SystemColors.Control
        Me.createMySqlTablesButton.Location = New System.Drawing.Point(9, 237)
        Me.createMySqlTablesButton.Name = "createMySqlTablesButton"
        Me.createMySqlTablesButton.Size = New System.Drawing.Size(140, 23)
        Me.createMySqlTablesButton.TabIndex = 6
        Me.createMySqlTablesButton.Text = "Создать таблицы"
        Me.createMySqlTablesButton.UseVisualStyleBackColor = True
        '
        'checkMySqlConnectionButton
        '
        Me.checkMySqlConnectionButton.BackColor = System.Drawing.SystemColors.Control
        Me.checkMySqlConnectionButton.Location = New System.Drawing.Point(9, 208)
        Me.checkMySqlConnectionButton.Name = "checkMySqlConnectionButton"
        Me.checkMySqlConnectionButton.Size = New System.Drawing.Size(140, 23)
        Me.checkMySqlConnectionButton.TabIndex = 6
        Me.checkMySqlConnectionButton.Text = "Проверить соединение"
        Me.checkMySqlConnectionButton.UseVisualStyleBackColor = True
        '
        'mySqlServerTypeComboBox
        '
        Me.mySqlServerTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.mySqlServerTypeComboBox.FormattingEnabled = True
        Me.mySqlServerTypeComboBox.Items.AddRange(New Object() {"Основной", "Резервный"})
        Me.mySqlServerTypeComboBox.Location = New System.Drawing.Point(9, 20)
        Me.mySqlServerTypeComboBox.Name = "mySqlServerTypeComboBox"
        Me.mySqlServerTypeComboBox.Size = New System.Drawing.Size(216, 21)
        Me.mySqlServerTypeComboBox.TabIndex = 0
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 3)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(106, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Тип сервера MySql:"
        '
        'mySqlPortNumericUpDown
        '
        Me.mySqlPortNumericUpDown.Location = New System.Drawing.Point(231, 61)
        Me.mySqlPortNumericUpDown.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.mySqlPortNumericUpDown.Name = "mySqlPortNumericUpDown"
        Me.mySqlPortNumericUpDown.Size = New System.Drawing.Size(64, 20)
        Me.mySqlPortNumericUpDown.TabIndex = 2
        Me.mySqlPortNumericUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.mySqlPortNumericUpDown.Value = New Decimal(New Integer() {65535, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 165)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(154, 13)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Пароль пользователя MySql:"
        '
        'mySqlUserPasswordTextBox
        '
        Me.mySqlUserPasswordTextBox.Location = New System.Drawing.Point(9, 182)
        Me.mySqlUserPasswordTextBox.MaxLength = 50
        Me.mySqlUserPasswordTextBox.Name = "mySqlUserPasswordTextBox"
        Me.mySqlUserPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.mySqlUserPasswordTextBox.Size = New System.Drawing.Size(216, 20)
        Me.mySqlUserPasswordTextBox.TabIndex = 5
        Me.mySqlUserPasswordTextBox.UseSystemPasswordChar = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 125)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(138, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Имя пользователя MySql:"
        '
        'mySqlUserNameTextBox
        '
        Me.mySqlUserNameTextBox.Location = New System.Drawing.Point(9, 142)
        Me.mySqlUserNameTextBox.MaxLength = 50
        Me.mySqlUserNameTextBox.Name = "mySqlUserNameTextBox"
        Me.mySqlUserNameTextBox.Size = New System.Drawing.Size(216, 20)
        Me.mySqlUserNameTextBox.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(228, 44)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Порт MySql:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 85)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(93, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Имя базы MySql:"
        '
        'mySqlBaseNameTextBox
        '
        Me.mySqlBaseNameTextBox.Location = New System.Drawing.Point(9, 102)
        Me.mySqlBaseNameTextBox.MaxLength = 50
        Me.mySqlBaseNameTextBox.Name = "mySqlBaseNameTextBox"
        Me.mySqlBaseNameTextBox.Size = New System.Drawing.Size(216, 20)
        Me.mySqlBaseNameTextBox.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Адрес MySql:"
        '
        'mySqlUrlTextBox
        '
        Me.mySqlUrlTextBox.Location = New System.Drawing.Point(9, 61)
        Me.mySqlUrlTextBox.MaxLength = 255
        Me.mySqlUrlTextBox.Name = "mySqlUrlTextBox"
        Me.mySqlUrlTextBox.Size = New System.Drawing.Size(216, 20)
        Me.mySqlUrlTextBox.TabIndex = 1
        '
        'exportTabPage
        '
        Me.exportTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.exportTabPage.Controls.Add(Me.lastFullExportTimeLabel)
        Me.exportTabPage.Controls.Add(Me.lastRestExportTimeLabel)
        Me.exportTabPage.Controls.Add(Me.Label15)
        Me.exportTabPage.Controls.Add(Me.Label16)
        Me.exportTabPage.Controls.Add(Me.Label13)
        Me.exportTabPage.Controls.Add(Me.Label12)
        Me.exportTabPage.Controls.Add(Me.depthReportsNumericUpDown)
        Me.exportTabPage.Controls.Add(Me.canExportReportsCheckBox)
        Me.exportTabPage.Controls.Add(Me.canExportTovarGroupsCheckBox)
        Me.exportTabPage.Controls.Add(Me.Label11)
        Me.exportTabPage.Controls.Add(Me.exportNowTypeComboBox)
        Me.exportTabPage.Controls.Add(Me.exportNowButton)
        Me.exportTabPage.Controls.Add(Me.exportRestScheduleControl)
        Me.exportTabPage.Controls.Add(Me.exportScheduleControl)
        Me.exportTabPage.Controls.Add(Me.Label10)
        Me.exportTabPage.Controls.Add(Me.Label8)
        Me.exportTabPage.Location = New System.Drawing.Point(4, 22)
        Me.exportTabPage.Name = "exportTabPage"
        Me.exportTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.exportTabPage.Size = New System.Drawing.Size(536, 419)
        Me.exportTabPage.TabIndex = 1
        Me.exportTabPage.Text = "Экспорт в КПК"
        '
        'lastFullExportTimeLabel
        '
        Me.lastFullExportTimeLabel.Location = New System.Drawing.Point(277, 240)
        Me.lastFullExportTimeLabel.Name = "lastFullExportTimeLabel"
        Me.lastFullExportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastFullExportTimeLabel.TabIndex = 11
        Me.lastFullExportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lastRestExportTimeLabel
        '
        Me.lastRestExportTimeLabel.Location = New System.Drawing.Point(277, 269)
        Me.lastRestExportTimeLabel.Name = "lastRestExportTimeLabel"
        Me.lastRestExportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastRestExportTimeLabel.TabIndex = 11
        Me.lastRestExportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(6, 269)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(265, 23)
        Me.Label15.TabIndex = 10
        Me.Label15.Text = "Время последнего экспорта 'Товарных остатков':"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(6, 240)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(267, 23)
        Me.Label16.TabIndex = 10
        Me.Label16.Text = "Время последнего 'Полного экспорта':"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label13
        '
        Me.Label13.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label13.Location = New System.Drawing.Point(8, 229)
        Me.Label13.Margin = New System.Windows.Forms.Padding(18, 0, 18, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(521, 2)
        Me.Label13.TabIndex = 9
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(365, 96)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(22, 13)
        Me.Label12.TabIndex = 8
        Me.Label12.Text = "дн."
        '
        'depthReportsNumericUpDown
        '
        Me.depthReportsNumericUpDown.Location = New System.Drawing.Point(320, 94)
        Me.depthReportsNumericUpDown.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.depthReportsNumericUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.depthReportsNumericUpDown.Name = "depthReportsNumericUpDown"
        Me.depthReportsNumericUpDown.Size = New System.Drawing.Size(43, 20)
        Me.depthReportsNumericUpDown.TabIndex = 7
        Me.depthReportsNumericUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.depthReportsNumericUpDown.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'canExportReportsCheckBox
        '
        Me.canExportReportsCheckBox.AutoSize = True
        Me.canExportReportsCheckBox.Location = New System.Drawing.Point(188, 95)
        Me.canExportReportsCheckBox.Name = "canExportReportsCheckBox"
        Me.canExportReportsCheckBox.Size = New System.Drawing.Size(135, 17)
        Me.canExportReportsCheckBox.TabIndex = 6
        Me.canExportReportsCheckBox.Text = "Выгружать отчёты за"
        Me.canExportReportsCheckBox.UseVisualStyleBackColor = True
        '
        'canExportTovarGroupsCheckBox
        '
        Me.canExportTovarGroupsCheckBox.AutoSize = True
        Me.canExportTovarGroupsCheckBox.Location = New System.Drawing.Point(9, 95)
        Me.canExportTovarGroupsCheckBox.Name = "canExportTovarGroupsCheckBox"
        Me.canExportTovarGroupsCheckBox.Size = New System.Drawing.Size(173, 17)
        Me.canExportTovarGroupsCheckBox.TabIndex = 5
        Me.canExportTovarGroupsCheckBox.Text = "Выгружать товарные группы"
        Me.canExportTovarGroupsCheckBox.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label11.Location = New System.Drawing.Point(9, 120)
        Me.Label11.Margin = New System.Windows.Forms.Padding(18, 0, 18, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(521, 2)
        Me.Label11.TabIndex = 4
        '
        'exportNowTypeComboBox
        '
        Me.exportNowTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.exportNowTypeComboBox.FormattingEnabled = True
        Me.exportNowTypeComboBox.Items.AddRange(New Object() {"Полный экспорт", "Товарные остатки"})
        Me.exportNowTypeComboBox.Location = New System.Drawing.Point(226, 391)
        Me.exportNowTypeComboBox.Name = "exportNowTypeComboBox"
        Me.exportNowTypeComboBox.Size = New System.Drawing.Size(148, 21)
        Me.exportNowTypeComboBox.TabIndex = 3
        '
        'exportNowButton
        '
        Me.exportNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.exportNowButton.Location = New System.Drawing.Point(380, 390)
        Me.exportNowButton.Name = "exportNowButton"
        Me.exportNowButton.Size = New System.Drawing.Size(150, 23)
        Me.exportNowButton.TabIndex = 2
        Me.exportNowButton.Text = "Экспортировать сейчас"
        Me.exportNowButton.UseVisualStyleBackColor = True
        '
        'exportRestScheduleControl
        '
        Me.exportRestScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.exportRestScheduleControl.EditorTitle = Nothing
        Me.exportRestScheduleControl.Location = New System.Drawing.Point(9, 146)
        Me.exportRestScheduleControl.Name = "exportRestScheduleControl"
        Me.exportRestScheduleControl.Size = New System.Drawing.Size(521, 70)
        Me.exportRestScheduleControl.TabIndex = 1
        '
        'exportScheduleControl
        '
        Me.exportScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.exportScheduleControl.EditorTitle = Nothing
        Me.exportScheduleControl.Location = New System.Drawing.Point(9, 19)
        Me.exportScheduleControl.Name = "exportScheduleControl"
        Me.exportScheduleControl.Size = New System.Drawing.Size(521, 70)
        Me.exportScheduleControl.TabIndex = 0
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 130)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(221, 13)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Расписание экспорта товарных остатков:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 3)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(165, 13)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Расписание полного экспорта:"
        '
        'importTabPage
        '
        Me.importTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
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
        Me.importTabPage.Size = New System.Drawing.Size(536, 419)
        Me.importTabPage.TabIndex = 2
        Me.importTabPage.Text = "Импорт из КПК"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(230, 97)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(31, 13)
        Me.Label18.TabIndex = 15
        Me.Label18.Text = "дней"
        '
        'depthDeleteOldDocsNumericUpDown
        '
        Me.depthDeleteOldDocsNumericUpDown.Location = New System.Drawing.Point(186, 95)
        Me.depthDeleteOldDocsNumericUpDown.Maximum = New Decimal(New Integer() {356, 0, 0, 0})
        Me.depthDeleteOldDocsNumericUpDown.Name = "depthDeleteOldDocsNumericUpDown"
        Me.depthDeleteOldDocsNumericUpDown.Size = New System.Drawing.Size(37, 20)
        Me.depthDeleteOldDocsNumericUpDown.TabIndex = 14
        '
        'deleteOldDocsCheckBox
        '
        Me.deleteOldDocsCheckBox.AutoSize = True
        Me.deleteOldDocsCheckBox.Location = New System.Drawing.Point(9, 96)
        Me.deleteOldDocsCheckBox.Name = "deleteOldDocsCheckBox"
        Me.deleteOldDocsCheckBox.Size = New System.Drawing.Size(171, 17)
        Me.deleteOldDocsCheckBox.TabIndex = 13
        Me.deleteOldDocsCheckBox.Text = "Удалять документы старше:"
        Me.deleteOldDocsCheckBox.UseVisualStyleBackColor = True
        '
        'lastImportTimeLabel
        '
        Me.lastImportTimeLabel.Location = New System.Drawing.Point(278, 132)
        Me.lastImportTimeLabel.Name = "lastImportTimeLabel"
        Me.lastImportTimeLabel.Size = New System.Drawing.Size(251, 23)
        Me.lastImportTimeLabel.TabIndex = 12
        Me.lastImportTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(8, 132)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(267, 23)
        Me.Label17.TabIndex = 11
        Me.Label17.Text = "Время последнего 'Импорта':"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label14
        '
        Me.Label14.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label14.Location = New System.Drawing.Point(8, 125)
        Me.Label14.Margin = New System.Windows.Forms.Padding(18, 0, 18, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(521, 2)
        Me.Label14.TabIndex = 10
        '
        'importNowButton
        '
        Me.importNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.importNowButton.Location = New System.Drawing.Point(380, 390)
        Me.importNowButton.Name = "importNowButton"
        Me.importNowButton.Size = New System.Drawing.Size(150, 23)
        Me.importNowButton.TabIndex = 1
        Me.importNowButton.Text = "Импортировать сейчас"
        Me.importNowButton.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 3)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(117, 13)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Расписание импорта:"
        '
        'importScheduleControl
        '
        Me.importScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.importScheduleControl.EditorTitle = Nothing
        Me.importScheduleControl.Location = New System.Drawing.Point(9, 19)
        Me.importScheduleControl.Name = "importScheduleControl"
        Me.importScheduleControl.Size = New System.Drawing.Size(521, 70)
        Me.importScheduleControl.TabIndex = 0
        '
        'changeButton
        '
        Me.changeButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeButton.Location = New System.Drawing.Point(188, 511)
        Me.changeButton.Name = "changeButton"
        Me.changeButton.Size = New System.Drawing.Size(75, 23)
        Me.changeButton.TabIndex = 0
        Me.changeButton.Text = "Изменить"
        Me.changeButton.UseVisualStyleBackColor = True
        '
        'cancelEditButton
        '
        Me.cancelEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelEditButton.Location = New System.Drawing.Point(275, 511)
        Me.cancelEditButton.Name = "cancelEditButton"
        Me.cancelEditButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelEditButton.TabIndex = 1
        Me.cancelEditButton.Text = "Отмена"
        Me.cancelEditButton.UseVisualStyleBackColor = True
        '
        'updateLastImportExportTimeTimer
        '
        Me.updateLastImportExportTimeTimer.Enabled = True
        Me.updateLastImportExportTimeTimer.Interval = 10000
        '
        'PdaExchangeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.cancelEditButton)
        Me.Controls.Add(Me.changeButton)
        Me.Controls.Add(Me.pdaExchangeTabControl)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "PdaExchangeForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Обмен с КПК"
        Me.pdaExchangeTabControl.ResumeLayout(False)
        Me.commonTabPage.ResumeLayout(False)
        Me.commonTabPage.PerformLayout()
        CType(Me.mySqlPortNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.exportTabPage.ResumeLayout(False)
        Me.exportTabPage.PerformLayout()
        CType(Me.depthReportsNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.importTabPage.ResumeLayout(False)
        Me.importTabPage.PerformLayout()
        CType(Me.depthDeleteOldDocsNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents pdaExchangeTabControl As System.Windows.Forms.TabControl
    Friend WithEvents commonTabPage As System.Windows.Forms.TabPage
    Friend WithEvents exportTabPage As System.Windows.Forms.TabPage
    Friend WithEvents changeButton As System.Windows.Forms.Button
    Friend WithEvents cancelEditButton As System.Windows.Forms.Button
    Friend WithEvents importTabPage As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents mySqlUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents mySqlBaseNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents mySqlUserNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents mySqlPortNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents mySqlServerTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents mySqlUserPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents checkMySqlConnectionButton As System.Windows.Forms.Button
    Friend WithEvents marketUserComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents changeMarketUserPasswordButton As System.Windows.Forms.Button
    Friend WithEvents exchangeActiveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents exportScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents exportNowButton As System.Windows.Forms.Button
    Friend WithEvents importScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents importNowButton As System.Windows.Forms.Button
    Friend WithEvents exportRestScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents showPasswordCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents createMySqlTablesButton As System.Windows.Forms.Button
    Friend WithEvents exportNowTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents canExportReportsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents canExportTovarGroupsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents depthReportsNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents lastRestExportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents lastFullExportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents updateLastImportExportTimeTimer As System.Windows.Forms.Timer
    Friend WithEvents lastImportTimeLabel As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents depthDeleteOldDocsNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents deleteOldDocsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
End Class
