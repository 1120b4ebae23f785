Imports System.Windows.Forms
Partial Class WebMagazinForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblWebMagazinName = New System.Windows.Forms.Label()
        Me.webMagazinNameTextBox = New System.Windows.Forms.TextBox()
        Me.lblUrl = New System.Windows.Forms.Label()
        Me.mySqlLoginTextBox = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.mySqlPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.createOrChangeButton = New System.Windows.Forms.Button()
        Me.cancelCreateOrChangeButton = New System.Windows.Forms.Button()
        Me.lblUrlForFtp = New System.Windows.Forms.Label()
        Me.showPasswordCheckBox = New System.Windows.Forms.CheckBox()
        Me.mySqlDbNameTextBox = New System.Windows.Forms.TextBox()
        Me.mySqlUrlTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.mySqlPortNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.webMagazinTabControl = New System.Windows.Forms.TabControl()
        Me.commonTabPage = New System.Windows.Forms.TabPage()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.webMagazinIdTextBox = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.setupSiteButton = New System.Windows.Forms.Button()
        Me.siteUrlTextBox = New System.Windows.Forms.TextBox()
        Me.checkFtpButton = New System.Windows.Forms.Button()
        Me.checkMySqlButton = New System.Windows.Forms.Button()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.browseLocalExchangeDirectoryButton = New System.Windows.Forms.Button()
        Me.exchangeOnCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.ftpPortNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.localExchangeDirectoryTextBox = New System.Windows.Forms.TextBox()
        Me.ftpUrlTextBox = New System.Windows.Forms.TextBox()
        Me.ftpLoginTextBox = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ftpPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.ftpDirectoryTextBox = New System.Windows.Forms.TextBox()
        Me.exportTabPage = New System.Windows.Forms.TabPage()
        Me.tovarTreeComboBox = New System.Windows.Forms.ComboBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.exportStatusButton = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.exportStoreCheckBox = New System.Windows.Forms.CheckBox()
        Me.splitByStoresRadioButton = New System.Windows.Forms.RadioButton()
        Me.summAllStoreRadioButton = New System.Windows.Forms.RadioButton()
        Me.filterStoreComboBox = New System.Windows.Forms.ComboBox()
        Me.changeFilterStoreButton = New System.Windows.Forms.Button()
        Me.guestPriceComboBox = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.resetDocumentsCheckBox = New System.Windows.Forms.CheckBox()
        Me.exportNowButton = New System.Windows.Forms.Button()
        Me.filterClientComboBox = New System.Windows.Forms.ComboBox()
        Me.filterTovarComboBox = New System.Windows.Forms.ComboBox()
        Me.changeFilterClientButton = New System.Windows.Forms.Button()
        Me.changeFilterTovarButton = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.workWithAgentsCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.exportScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.importTabPage = New System.Windows.Forms.TabPage()
        Me.getOrderNewClientCheckBox = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.storeUserForGuestOrderLabel = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.agentAndContractUserCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.marketUserComboBox = New System.Windows.Forms.ComboBox()
        Me.changeUserPasswordButton = New System.Windows.Forms.Button()
        Me.withoutOrderLimitationCheckBox = New System.Windows.Forms.CheckBox()
        Me.importNowButton = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.importScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl()
        Me.noticeTabPage = New System.Windows.Forms.TabPage()
        Me.smtpSslEnabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.useEmailManagerFromContractRadioButton = New System.Windows.Forms.RadioButton()
        Me.useEmailManagerRadioButton = New System.Windows.Forms.RadioButton()
        Me.emailManagerNewOrderTextBox = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.notifyManagerNewOrderCheckBox = New System.Windows.Forms.CheckBox()
        Me.emailManagerNewClientTextBox = New System.Windows.Forms.TextBox()
        Me.notifyManagerNewClientCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.emailPasswordTextBox = New System.Windows.Forms.TextBox()
        Me.smtpPortNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.emailFromTextBox = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.smtpServerTextBox = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.notifyStatusChangedByEmailCheckBox = New System.Windows.Forms.CheckBox()
        Me.infoToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.marketUsersBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        CType(Me.mySqlPortNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.webMagazinTabControl.SuspendLayout()
        Me.commonTabPage.SuspendLayout()
        CType(Me.ftpPortNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.exportTabPage.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.importTabPage.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.noticeTabPage.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.smtpPortNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.marketUsersBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BackgroundImage = My.Resources.Resources.top6
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 0
        '
        'lblWebMagazinName
        '
        Me.lblWebMagazinName.AutoSize = True
        Me.lblWebMagazinName.Location = New System.Drawing.Point(6, 3)
        Me.lblWebMagazinName.Name = "lblWebMagazinName"
        Me.lblWebMagazinName.Size = New System.Drawing.Size(160, 13)
        Me.lblWebMagazinName.TabIndex = 1
        Me.lblWebMagazinName.Text = "Наименование Веб магазина:"
        '
        'webMagazinNameTextBox
        '
        Me.webMagazinNameTextBox.Location = New System.Drawing.Point(6, 20)
        Me.webMagazinNameTextBox.MaxLength = 100
        Me.webMagazinNameTextBox.Name = "webMagazinNameTextBox"
        Me.webMagazinNameTextBox.Size = New System.Drawing.Size(259, 20)
        Me.webMagazinNameTextBox.TabIndex = 0
        '
        'lblUrl
        '
        Me.lblUrl.AutoSize = True
        Me.lblUrl.Location = New System.Drawing.Point(6, 44)
        Me.lblUrl.Name = "lblUrl"
        Me.lblUrl.Size = New System.Drawing.Size(73, 13)
        Me.lblUrl.TabIndex = 3
        Me.lblUrl.Text = "Адрес MySql:"
        '
        'mySqlLoginTextBox
        '
        Me.mySqlLoginTextBox.Location = New System.Drawing.Point(6, 144)
        Me.mySqlLoginTextBox.MaxLength = 50
        Me.mySqlLoginTextBox.Name = "mySqlLoginTextBox"
        Me.mySqlLoginTextBox.Size = New System.Drawing.Size(176, 20)
        Me.mySqlLoginTextBox.TabIndex = 4
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(6, 168)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(116, 13)
        Me.lblPassword.TabIndex = 5
        Me.lblPassword.Text = "Пароль к базе MySql:"
        '
        'mySqlPasswordTextBox
        '
        Me.mySqlPasswordTextBox.Location = New System.Drawing.Point(6, 186)
        Me.mySqlPasswordTextBox.MaxLength = 50
        Me.mySqlPasswordTextBox.Name = "mySqlPasswordTextBox"
        Me.mySqlPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.mySqlPasswordTextBox.Size = New System.Drawing.Size(176, 20)
        Me.mySqlPasswordTextBox.TabIndex = 5
        Me.mySqlPasswordTextBox.UseSystemPasswordChar = True
        '
        'createOrChangeButton
        '
        Me.createOrChangeButton.BackColor = System.Drawing.SystemColors.Control
        Me.createOrChangeButton.Location = New System.Drawing.Point(191, 508)
        Me.createOrChangeButton.Margin = New System.Windows.Forms.Padding(6)
        Me.createOrChangeButton.Name = "createOrChangeButton"
        Me.createOrChangeButton.Size = New System.Drawing.Size(75, 23)
        Me.createOrChangeButton.TabIndex = 0
        Me.createOrChangeButton.UseVisualStyleBackColor = True
        '
        'cancelCreateOrChangeButton
        '
        Me.cancelCreateOrChangeButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelCreateOrChangeButton.Location = New System.Drawing.Point(278, 508)
        Me.cancelCreateOrChangeButton.Margin = New System.Windows.Forms.Padding(6)
        Me.cancelCreateOrChangeButton.Name = "cancelCreateOrChangeButton"
        Me.cancelCreateOrChangeButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelCreateOrChangeButton.TabIndex = 1
        Me.cancelCreateOrChangeButton.Text = "Отмена"
        Me.cancelCreateOrChangeButton.UseVisualStyleBackColor = True
        '
        'lblUrlForFtp
        '
        Me.lblUrlForFtp.AutoSize = True
        Me.lblUrlForFtp.Location = New System.Drawing.Point(6, 85)
        Me.lblUrlForFtp.Name = "lblUrlForFtp"
        Me.lblUrlForFtp.Size = New System.Drawing.Size(102, 13)
        Me.lblUrlForFtp.TabIndex = 3
        Me.lblUrlForFtp.Text = "Имя базы в MySql:"
        '
        'showPasswordCheckBox
        '
        Me.showPasswordCheckBox.AutoSize = True
        Me.showPasswordCheckBox.Location = New System.Drawing.Point(415, 390)
        Me.showPasswordCheckBox.Name = "showPasswordCheckBox"
        Me.showPasswordCheckBox.Size = New System.Drawing.Size(114, 17)
        Me.showPasswordCheckBox.TabIndex = 16
        Me.showPasswordCheckBox.Text = "Показать пароли"
        Me.showPasswordCheckBox.UseVisualStyleBackColor = True
        '
        'mySqlDbNameTextBox
        '
        Me.mySqlDbNameTextBox.Location = New System.Drawing.Point(6, 102)
        Me.mySqlDbNameTextBox.MaxLength = 50
        Me.mySqlDbNameTextBox.Name = "mySqlDbNameTextBox"
        Me.mySqlDbNameTextBox.Size = New System.Drawing.Size(176, 20)
        Me.mySqlDbNameTextBox.TabIndex = 3
        '
        'mySqlUrlTextBox
        '
        Me.mySqlUrlTextBox.Location = New System.Drawing.Point(6, 61)
        Me.mySqlUrlTextBox.MaxLength = 255
        Me.mySqlUrlTextBox.Name = "mySqlUrlTextBox"
        Me.mySqlUrlTextBox.Size = New System.Drawing.Size(176, 20)
        Me.mySqlUrlTextBox.TabIndex = 1
        Me.mySqlUrlTextBox.WordWrap = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(185, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(67, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Порт MySql:"
        '
        'mySqlPortNumericUpDown
        '
        Me.mySqlPortNumericUpDown.Location = New System.Drawing.Point(188, 61)
        Me.mySqlPortNumericUpDown.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.mySqlPortNumericUpDown.Name = "mySqlPortNumericUpDown"
        Me.mySqlPortNumericUpDown.Size = New System.Drawing.Size(77, 20)
        Me.mySqlPortNumericUpDown.TabIndex = 2
        Me.mySqlPortNumericUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.mySqlPortNumericUpDown.Value = New Decimal(New Integer() {DefaultMySqlPort, 0, 0, 0})
        '
        'webMagazinTabControl
        '
        Me.webMagazinTabControl.Controls.Add(Me.commonTabPage)
        Me.webMagazinTabControl.Controls.Add(Me.exportTabPage)
        Me.webMagazinTabControl.Controls.Add(Me.importTabPage)
        Me.webMagazinTabControl.Controls.Add(Me.noticeTabPage)
        Me.webMagazinTabControl.Dock = System.Windows.Forms.DockStyle.Top
        Me.webMagazinTabControl.Location = New System.Drawing.Point(0, 60)
        Me.webMagazinTabControl.Name = "webMagazinTabControl"
        Me.webMagazinTabControl.SelectedIndex = 0
        Me.webMagazinTabControl.Size = New System.Drawing.Size(544, 439)
        Me.webMagazinTabControl.TabIndex = 0
        '
        'commonTabPage
        '
        Me.commonTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.commonTabPage.Controls.Add(Me.Label28)
        Me.commonTabPage.Controls.Add(Me.webMagazinIdTextBox)
        Me.commonTabPage.Controls.Add(Me.Label16)
        Me.commonTabPage.Controls.Add(Me.setupSiteButton)
        Me.commonTabPage.Controls.Add(Me.siteUrlTextBox)
        Me.commonTabPage.Controls.Add(Me.checkFtpButton)
        Me.commonTabPage.Controls.Add(Me.checkMySqlButton)
        Me.commonTabPage.Controls.Add(Me.Label13)
        Me.commonTabPage.Controls.Add(Me.browseLocalExchangeDirectoryButton)
        Me.commonTabPage.Controls.Add(Me.exchangeOnCheckBox)
        Me.commonTabPage.Controls.Add(Me.Label10)
        Me.commonTabPage.Controls.Add(Me.lblWebMagazinName)
        Me.commonTabPage.Controls.Add(Me.showPasswordCheckBox)
        Me.commonTabPage.Controls.Add(Me.ftpPortNumericUpDown)
        Me.commonTabPage.Controls.Add(Me.mySqlPortNumericUpDown)
        Me.commonTabPage.Controls.Add(Me.localExchangeDirectoryTextBox)
        Me.commonTabPage.Controls.Add(Me.webMagazinNameTextBox)
        Me.commonTabPage.Controls.Add(Me.ftpUrlTextBox)
        Me.commonTabPage.Controls.Add(Me.ftpLoginTextBox)
        Me.commonTabPage.Controls.Add(Me.mySqlUrlTextBox)
        Me.commonTabPage.Controls.Add(Me.Label6)
        Me.commonTabPage.Controls.Add(Me.mySqlDbNameTextBox)
        Me.commonTabPage.Controls.Add(Me.Label5)
        Me.commonTabPage.Controls.Add(Me.lblUrl)
        Me.commonTabPage.Controls.Add(Me.Label4)
        Me.commonTabPage.Controls.Add(Me.Label1)
        Me.commonTabPage.Controls.Add(Me.Label3)
        Me.commonTabPage.Controls.Add(Me.lblUrlForFtp)
        Me.commonTabPage.Controls.Add(Me.Label2)
        Me.commonTabPage.Controls.Add(Me.lblPassword)
        Me.commonTabPage.Controls.Add(Me.ftpPasswordTextBox)
        Me.commonTabPage.Controls.Add(Me.ftpDirectoryTextBox)
        Me.commonTabPage.Controls.Add(Me.mySqlLoginTextBox)
        Me.commonTabPage.Controls.Add(Me.mySqlPasswordTextBox)
        Me.commonTabPage.Location = New System.Drawing.Point(4, 22)
        Me.commonTabPage.Name = "commonTabPage"
        Me.commonTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.commonTabPage.Size = New System.Drawing.Size(536, 413)
        Me.commonTabPage.TabIndex = 0
        Me.commonTabPage.Text = "Общие"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(6, 349)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(103, 13)
        Me.Label28.TabIndex = 24
        Me.Label28.Text = "Код Веб магазина:"
        '
        'webMagazinIdTextBox
        '
        Me.webMagazinIdTextBox.Enabled = False
        Me.webMagazinIdTextBox.Location = New System.Drawing.Point(111, 346)
        Me.webMagazinIdTextBox.MaxLength = 100
        Me.webMagazinIdTextBox.Name = "webMagazinIdTextBox"
        Me.webMagazinIdTextBox.Size = New System.Drawing.Size(71, 20)
        Me.webMagazinIdTextBox.TabIndex = 23
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(271, 238)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(73, 13)
        Me.Label16.TabIndex = 22
        Me.Label16.Text = "Адрес сайта:"
        '
        'setupSiteButton
        '
        Me.setupSiteButton.BackColor = System.Drawing.SystemColors.Control
        Me.setupSiteButton.Location = New System.Drawing.Point(271, 282)
        Me.setupSiteButton.Name = "setupSiteButton"
        Me.setupSiteButton.Size = New System.Drawing.Size(140, 23)
        Me.setupSiteButton.TabIndex = DefaultFtpPort
        Me.setupSiteButton.Text = "Настроить сайт"
        Me.setupSiteButton.UseVisualStyleBackColor = True
        '
        'siteUrlTextBox
        '
        Me.siteUrlTextBox.Location = New System.Drawing.Point(271, 256)
        Me.siteUrlTextBox.Name = "siteUrlTextBox"
        Me.siteUrlTextBox.Size = New System.Drawing.Size(176, 20)
        Me.siteUrlTextBox.TabIndex = 19
        '
        'checkFtpButton
        '
        Me.checkFtpButton.BackColor = System.Drawing.SystemColors.Control
        Me.checkFtpButton.Location = New System.Drawing.Point(271, 212)
        Me.checkFtpButton.Name = "checkFtpButton"
        Me.checkFtpButton.Size = New System.Drawing.Size(140, 23)
        Me.checkFtpButton.TabIndex = 14
        Me.checkFtpButton.Text = "Проверить соединение"
        Me.checkFtpButton.UseVisualStyleBackColor = True
        '
        'checkMySqlButton
        '
        Me.checkMySqlButton.BackColor = System.Drawing.SystemColors.Control
        Me.checkMySqlButton.Location = New System.Drawing.Point(6, 212)
        Me.checkMySqlButton.Name = "checkMySqlButton"
        Me.checkMySqlButton.Size = New System.Drawing.Size(140, 23)
        Me.checkMySqlButton.TabIndex = 6
        Me.checkMySqlButton.Text = "Проверить соединение"
        Me.checkMySqlButton.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(6, 126)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(109, 13)
        Me.Label13.TabIndex = 18
        Me.Label13.Text = "Логин к базе MySql:"
        '
        'browseLocalExchangeDirectoryButton
        '
        Me.browseLocalExchangeDirectoryButton.BackColor = System.Drawing.SystemColors.Control
        Me.browseLocalExchangeDirectoryButton.Location = New System.Drawing.Point(453, 18)
        Me.browseLocalExchangeDirectoryButton.Name = "browseLocalExchangeDirectoryButton"
        Me.browseLocalExchangeDirectoryButton.Size = New System.Drawing.Size(75, 23)
        Me.browseLocalExchangeDirectoryButton.TabIndex = 8
        Me.browseLocalExchangeDirectoryButton.Text = "Обзор..."
        Me.browseLocalExchangeDirectoryButton.UseVisualStyleBackColor = True
        '
        'exchangeOnCheckBox
        '
        Me.exchangeOnCheckBox.AutoSize = True
        Me.exchangeOnCheckBox.Location = New System.Drawing.Point(9, 390)
        Me.exchangeOnCheckBox.Name = "exchangeOnCheckBox"
        Me.exchangeOnCheckBox.Size = New System.Drawing.Size(106, 17)
        Me.exchangeOnCheckBox.TabIndex = 15
        Me.exchangeOnCheckBox.Text = "Обмен включен"
        Me.exchangeOnCheckBox.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(271, 3)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(218, 13)
        Me.Label10.TabIndex = 15
        Me.Label10.Text = "Общая директория для обмена файлами:"
        '
        'ftpPortNumericUpDown
        '
        Me.ftpPortNumericUpDown.Location = New System.Drawing.Point(453, 61)
        Me.ftpPortNumericUpDown.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.ftpPortNumericUpDown.Name = "ftpPortNumericUpDown"
        Me.ftpPortNumericUpDown.Size = New System.Drawing.Size(77, 20)
        Me.ftpPortNumericUpDown.TabIndex = 10
        Me.ftpPortNumericUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ftpPortNumericUpDown.Value = New Decimal(New Integer() {DefaultFtpPort, 0, 0, 0})
        '
        'localExchangeDirectoryTextBox
        '
        Me.localExchangeDirectoryTextBox.Location = New System.Drawing.Point(271, 20)
        Me.localExchangeDirectoryTextBox.MaxLength = 255
        Me.localExchangeDirectoryTextBox.Name = "localExchangeDirectoryTextBox"
        Me.localExchangeDirectoryTextBox.ReadOnly = True
        Me.localExchangeDirectoryTextBox.Size = New System.Drawing.Size(176, 20)
        Me.localExchangeDirectoryTextBox.TabIndex = 7
        '
        'ftpUrlTextBox
        '
        Me.ftpUrlTextBox.Location = New System.Drawing.Point(271, 61)
        Me.ftpUrlTextBox.MaxLength = 255
        Me.ftpUrlTextBox.Name = "ftpUrlTextBox"
        Me.ftpUrlTextBox.Size = New System.Drawing.Size(176, 20)
        Me.ftpUrlTextBox.TabIndex = 9
        Me.ftpUrlTextBox.WordWrap = False
        '
        'ftpLoginTextBox
        '
        Me.ftpLoginTextBox.Location = New System.Drawing.Point(271, 102)
        Me.ftpLoginTextBox.MaxLength = 50
        Me.ftpLoginTextBox.Name = "ftpLoginTextBox"
        Me.ftpLoginTextBox.Size = New System.Drawing.Size(176, 20)
        Me.ftpLoginTextBox.TabIndex = 11
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(271, 44)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(64, 13)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Адрес FTP:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(450, 44)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Порт FTP:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(271, 85)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Логин FTP:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(271, 168)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(146, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Путь Веб магазина на FTP:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(271, 126)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(71, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Пароль FTP:"
        '
        'ftpPasswordTextBox
        '
        Me.ftpPasswordTextBox.Location = New System.Drawing.Point(271, 144)
        Me.ftpPasswordTextBox.MaxLength = 50
        Me.ftpPasswordTextBox.Name = "ftpPasswordTextBox"
        Me.ftpPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.ftpPasswordTextBox.Size = New System.Drawing.Size(176, 20)
        Me.ftpPasswordTextBox.TabIndex = 12
        Me.ftpPasswordTextBox.UseSystemPasswordChar = True
        '
        'ftpDirectoryTextBox
        '
        Me.ftpDirectoryTextBox.Location = New System.Drawing.Point(271, 186)
        Me.ftpDirectoryTextBox.MaxLength = 255
        Me.ftpDirectoryTextBox.Name = "ftpDirectoryTextBox"
        Me.ftpDirectoryTextBox.Size = New System.Drawing.Size(176, 20)
        Me.ftpDirectoryTextBox.TabIndex = 13
        '
        'exportTabPage
        '
        Me.exportTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.exportTabPage.Controls.Add(Me.tovarTreeComboBox)
        Me.exportTabPage.Controls.Add(Me.Label22)
        Me.exportTabPage.Controls.Add(Me.Label15)
        Me.exportTabPage.Controls.Add(Me.exportStatusButton)
        Me.exportTabPage.Controls.Add(Me.GroupBox1)
        Me.exportTabPage.Controls.Add(Me.guestPriceComboBox)
        Me.exportTabPage.Controls.Add(Me.Label17)
        Me.exportTabPage.Controls.Add(Me.resetDocumentsCheckBox)
        Me.exportTabPage.Controls.Add(Me.exportNowButton)
        Me.exportTabPage.Controls.Add(Me.filterClientComboBox)
        Me.exportTabPage.Controls.Add(Me.filterTovarComboBox)
        Me.exportTabPage.Controls.Add(Me.changeFilterClientButton)
        Me.exportTabPage.Controls.Add(Me.changeFilterTovarButton)
        Me.exportTabPage.Controls.Add(Me.Label12)
        Me.exportTabPage.Controls.Add(Me.Label11)
        Me.exportTabPage.Controls.Add(Me.workWithAgentsCheckBox)
        Me.exportTabPage.Controls.Add(Me.Label9)
        Me.exportTabPage.Controls.Add(Me.exportScheduleControl)
        Me.exportTabPage.Location = New System.Drawing.Point(4, 22)
        Me.exportTabPage.Name = "exportTabPage"
        Me.exportTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.exportTabPage.Size = New System.Drawing.Size(536, 413)
        Me.exportTabPage.TabIndex = 2
        Me.exportTabPage.Text = "Экспорт в Веб магазин"
        '
        'tovarTreeComboBox
        '
        Me.tovarTreeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tovarTreeComboBox.FormattingEnabled = True
        Me.tovarTreeComboBox.Location = New System.Drawing.Point(201, 291)
        Me.tovarTreeComboBox.Name = "tovarTreeComboBox"
        Me.tovarTreeComboBox.Size = New System.Drawing.Size(240, DefaultFtpPort)
        Me.tovarTreeComboBox.TabIndex = 24
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(6, 294)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(188, 13)
        Me.Label22.TabIndex = 23
        Me.Label22.Text = "Для дерева товаров использовать:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(8, 267)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(300, 13)
        Me.Label15.TabIndex = 22
        Me.Label15.Text = "Соответствие статусов заказов Веб магазина и Маркета"
        '
        'exportStatusButton
        '
        Me.exportStatusButton.BackColor = System.Drawing.SystemColors.Control
        Me.exportStatusButton.Location = New System.Drawing.Point(314, 262)
        Me.exportStatusButton.Name = "exportStatusButton"
        Me.exportStatusButton.Size = New System.Drawing.Size(37, 23)
        Me.exportStatusButton.TabIndex = DefaultFtpPort
        Me.exportStatusButton.Text = "..."
        Me.exportStatusButton.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.exportStoreCheckBox)
        Me.GroupBox1.Controls.Add(Me.splitByStoresRadioButton)
        Me.GroupBox1.Controls.Add(Me.summAllStoreRadioButton)
        Me.GroupBox1.Controls.Add(Me.filterStoreComboBox)
        Me.GroupBox1.Controls.Add(Me.changeFilterStoreButton)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GroupBox1.Location = New System.Drawing.Point(6, 97)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(282, 121)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Товарные остатки по складам"
        '
        'exportStoreCheckBox
        '
        Me.exportStoreCheckBox.AutoSize = True
        Me.exportStoreCheckBox.Location = New System.Drawing.Point(7, 20)
        Me.exportStoreCheckBox.Name = "exportStoreCheckBox"
        Me.exportStoreCheckBox.Size = New System.Drawing.Size(212, 17)
        Me.exportStoreCheckBox.TabIndex = 12
        Me.exportStoreCheckBox.Text = "Не экспортировать и не отображать"
        Me.exportStoreCheckBox.UseVisualStyleBackColor = True
        '
        'splitByStoresRadioButton
        '
        Me.splitByStoresRadioButton.AutoSize = True
        Me.splitByStoresRadioButton.Location = New System.Drawing.Point(5, 93)
        Me.splitByStoresRadioButton.Name = "splitByStoresRadioButton"
        Me.splitByStoresRadioButton.Size = New System.Drawing.Size(268, 17)
        Me.splitByStoresRadioButton.TabIndex = 0
        Me.splitByStoresRadioButton.Text = "На складах, ограниченных договором партнера"
        Me.infoToolTip.SetToolTip(Me.splitByStoresRadioButton, "Будут показаны остатки на складах торгового агента" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " в выбранном договоре партнера")
        Me.splitByStoresRadioButton.UseVisualStyleBackColor = True
        '
        'summAllStoreRadioButton
        '
        Me.summAllStoreRadioButton.AutoSize = True
        Me.summAllStoreRadioButton.Checked = True
        Me.summAllStoreRadioButton.Location = New System.Drawing.Point(5, 70)
        Me.summAllStoreRadioButton.Name = "summAllStoreRadioButton"
        Me.summAllStoreRadioButton.Size = New System.Drawing.Size(230, 17)
        Me.summAllStoreRadioButton.TabIndex = 0
        Me.summAllStoreRadioButton.TabStop = True
        Me.summAllStoreRadioButton.Text = "Суммарные на всех выбранных складах"
        Me.infoToolTip.SetToolTip(Me.summAllStoreRadioButton, "Будут показаны остатки," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "просуммированные по всем скл" & _
                "адам в фильтре")
        Me.summAllStoreRadioButton.UseVisualStyleBackColor = True
        '
        'filterStoreComboBox
        '
        Me.filterStoreComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.filterStoreComboBox.FormattingEnabled = True
        Me.filterStoreComboBox.Location = New System.Drawing.Point(6, 43)
        Me.filterStoreComboBox.Name = "filterStoreComboBox"
        Me.filterStoreComboBox.Size = New System.Drawing.Size(223, DefaultFtpPort)
        Me.filterStoreComboBox.TabIndex = 10
        '
        'changeFilterStoreButton
        '
        Me.changeFilterStoreButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeFilterStoreButton.BackgroundImage = My.Resources.Resources.Фильтр22х22
        Me.changeFilterStoreButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeFilterStoreButton.Location = New System.Drawing.Point(235, 37)
        Me.changeFilterStoreButton.Name = "changeFilterStoreButton"
        Me.changeFilterStoreButton.Size = New System.Drawing.Size(34, 31)
        Me.changeFilterStoreButton.TabIndex = 11
        Me.changeFilterStoreButton.UseVisualStyleBackColor = True
        '
        'guestPriceComboBox
        '
        Me.guestPriceComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.guestPriceComboBox.FormattingEnabled = True
        Me.guestPriceComboBox.Location = New System.Drawing.Point(9, 237)
        Me.guestPriceComboBox.Name = "guestPriceComboBox"
        Me.guestPriceComboBox.Size = New System.Drawing.Size(223, DefaultFtpPort)
        Me.guestPriceComboBox.TabIndex = 18
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(6, 221)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(149, 13)
        Me.Label17.TabIndex = 17
        Me.Label17.Text = "Прайс для гостевого входа:"
        '
        'resetDocumentsCheckBox
        '
        Me.resetDocumentsCheckBox.Location = New System.Drawing.Point(383, 331)
        Me.resetDocumentsCheckBox.Name = "resetDocumentsCheckBox"
        Me.resetDocumentsCheckBox.Size = New System.Drawing.Size(150, 47)
        Me.resetDocumentsCheckBox.TabIndex = 16
        Me.resetDocumentsCheckBox.Text = "Повторная выгрузка первичных документов"
        Me.resetDocumentsCheckBox.UseVisualStyleBackColor = True
        '
        'exportNowButton
        '
        Me.exportNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.exportNowButton.Location = New System.Drawing.Point(380, 384)
        Me.exportNowButton.Name = "exportNowButton"
        Me.exportNowButton.Size = New System.Drawing.Size(150, 23)
        Me.exportNowButton.TabIndex = 15
        Me.exportNowButton.Text = "Экспортировать сейчас"
        Me.exportNowButton.UseVisualStyleBackColor = True
        '
        'filterClientComboBox
        '
        Me.filterClientComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.filterClientComboBox.FormattingEnabled = True
        Me.filterClientComboBox.Location = New System.Drawing.Point(9, 65)
        Me.filterClientComboBox.Name = "filterClientComboBox"
        Me.filterClientComboBox.Size = New System.Drawing.Size(223, DefaultFtpPort)
        Me.filterClientComboBox.TabIndex = 10
        '
        'filterTovarComboBox
        '
        Me.filterTovarComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.filterTovarComboBox.FormattingEnabled = True
        Me.filterTovarComboBox.Location = New System.Drawing.Point(9, DefaultSmtpPort)
        Me.filterTovarComboBox.Name = "filterTovarComboBox"
        Me.filterTovarComboBox.Size = New System.Drawing.Size(223, DefaultFtpPort)
        Me.filterTovarComboBox.TabIndex = 7
        '
        'changeFilterClientButton
        '
        Me.changeFilterClientButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeFilterClientButton.BackgroundImage = My.Resources.Resources.Фильтр22х22
        Me.changeFilterClientButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeFilterClientButton.Location = New System.Drawing.Point(238, 59)
        Me.changeFilterClientButton.Name = "changeFilterClientButton"
        Me.changeFilterClientButton.Size = New System.Drawing.Size(34, 31)
        Me.changeFilterClientButton.TabIndex = 11
        Me.changeFilterClientButton.UseVisualStyleBackColor = True
        '
        'changeFilterTovarButton
        '
        Me.changeFilterTovarButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeFilterTovarButton.BackgroundImage = My.Resources.Resources.Фильтр22х22
        Me.changeFilterTovarButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeFilterTovarButton.Location = New System.Drawing.Point(238, 19)
        Me.changeFilterTovarButton.Name = "changeFilterTovarButton"
        Me.changeFilterTovarButton.Size = New System.Drawing.Size(34, 31)
        Me.changeFilterTovarButton.TabIndex = 8
        Me.changeFilterTovarButton.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 49)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(123, 13)
        Me.Label12.TabIndex = 12
        Me.Label12.Text = "Фильтр по партнерам:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 7)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(102, 13)
        Me.Label11.TabIndex = 13
        Me.Label11.Text = "Фильтр по товару:"
        '
        'workWithAgentsCheckBox
        '
        Me.workWithAgentsCheckBox.AutoSize = True
        Me.workWithAgentsCheckBox.Location = New System.Drawing.Point(10, 388)
        Me.workWithAgentsCheckBox.Name = "workWithAgentsCheckBox"
        Me.workWithAgentsCheckBox.Size = New System.Drawing.Size(181, 17)
        Me.workWithAgentsCheckBox.TabIndex = 6
        Me.workWithAgentsCheckBox.Text = "Работа с торговыми агентами"
        Me.workWithAgentsCheckBox.UseVisualStyleBackColor = True
        Me.workWithAgentsCheckBox.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(285, 7)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(121, 13)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "Расписание экспорта:"
        '
        'exportScheduleControl
        '
        Me.exportScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.exportScheduleControl.EditorTitle = "Расписание экспорта на сервер"
        Me.exportScheduleControl.Location = New System.Drawing.Point(289, DefaultSmtpPort)
        Me.exportScheduleControl.Name = "exportScheduleControl"
        Me.exportScheduleControl.Size = New System.Drawing.Size(240, 105)
        Me.exportScheduleControl.TabIndex = 14
        '
        'importTabPage
        '
        Me.importTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.importTabPage.Controls.Add(Me.getOrderNewClientCheckBox)
        Me.importTabPage.Controls.Add(Me.GroupBox2)
        Me.importTabPage.Controls.Add(Me.withoutOrderLimitationCheckBox)
        Me.importTabPage.Controls.Add(Me.importNowButton)
        Me.importTabPage.Controls.Add(Me.Label8)
        Me.importTabPage.Controls.Add(Me.importScheduleControl)
        Me.importTabPage.Location = New System.Drawing.Point(4, 22)
        Me.importTabPage.Name = "importTabPage"
        Me.importTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.importTabPage.Size = New System.Drawing.Size(536, 413)
        Me.importTabPage.TabIndex = 3
        Me.importTabPage.Text = "Импорт из Веб магазина"
        '
        'getOrderNewClientCheckBox
        '
        Me.getOrderNewClientCheckBox.AutoSize = True
        Me.getOrderNewClientCheckBox.Location = New System.Drawing.Point(14, 183)
        Me.getOrderNewClientCheckBox.Name = "getOrderNewClientCheckBox"
        Me.getOrderNewClientCheckBox.Size = New System.Drawing.Size(249, 30)
        Me.getOrderNewClientCheckBox.TabIndex = 16
        Me.getOrderNewClientCheckBox.Text = "Принимать заказ от партнера ожидающего" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " регистрацию"
        Me.getOrderNewClientCheckBox.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.storeUserForGuestOrderLabel)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.agentAndContractUserCheckBox)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.marketUserComboBox)
        Me.GroupBox2.Controls.Add(Me.changeUserPasswordButton)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 7)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(275, 147)
        Me.GroupBox2.TabIndex = 15
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Пользователь при создании заказа"
        '
        'storeUserForGuestOrderLabel
        '
        Me.storeUserForGuestOrderLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.storeUserForGuestOrderLabel.Location = New System.Drawing.Point(6, 87)
        Me.storeUserForGuestOrderLabel.Name = "storeUserForGuestOrderLabel"
        Me.storeUserForGuestOrderLabel.Size = New System.Drawing.Size(263, 23)
        Me.storeUserForGuestOrderLabel.TabIndex = 16
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 69)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(231, 13)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Склад пользователя для гостевых заказов:"
        '
        'agentAndContractUserCheckBox
        '
        Me.agentAndContractUserCheckBox.AutoSize = True
        Me.agentAndContractUserCheckBox.Location = New System.Drawing.Point(6, 119)
        Me.agentAndContractUserCheckBox.Name = "agentAndContractUserCheckBox"
        Me.agentAndContractUserCheckBox.Size = New System.Drawing.Size(255, 17)
        Me.agentAndContractUserCheckBox.TabIndex = 7
        Me.agentAndContractUserCheckBox.Text = "Торговый агент и пользователь из договора"
        Me.agentAndContractUserCheckBox.UseVisualStyleBackColor = True
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(6, DefaultFtpPort)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(130, 13)
        Me.Label14.TabIndex = 12
        Me.Label14.Text = "Пользователь Маркета:"
        '
        'marketUserComboBox
        '
        Me.marketUserComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.marketUserComboBox.FormattingEnabled = True
        Me.marketUserComboBox.Location = New System.Drawing.Point(6, 41)
        Me.marketUserComboBox.Name = "marketUserComboBox"
        Me.marketUserComboBox.Size = New System.Drawing.Size(223, DefaultFtpPort)
        Me.marketUserComboBox.TabIndex = 8
        '
        'changeUserPasswordButton
        '
        Me.changeUserPasswordButton.BackColor = System.Drawing.SystemColors.Control
        Me.changeUserPasswordButton.BackgroundImage = My.Resources.Resources.key_vert_22x22
        Me.changeUserPasswordButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.changeUserPasswordButton.Location = New System.Drawing.Point(235, 35)
        Me.changeUserPasswordButton.Name = "changeUserPasswordButton"
        Me.changeUserPasswordButton.Size = New System.Drawing.Size(34, 31)
        Me.changeUserPasswordButton.TabIndex = 9
        Me.infoToolTip.SetToolTip(Me.changeUserPasswordButton, "Пароль пользователя")
        Me.changeUserPasswordButton.UseVisualStyleBackColor = True
        '
        'withoutOrderLimitationCheckBox
        '
        Me.withoutOrderLimitationCheckBox.AutoSize = True
        Me.withoutOrderLimitationCheckBox.Location = New System.Drawing.Point(14, 160)
        Me.withoutOrderLimitationCheckBox.Name = "withoutOrderLimitationCheckBox"
        Me.withoutOrderLimitationCheckBox.Size = New System.Drawing.Size(263, 17)
        Me.withoutOrderLimitationCheckBox.TabIndex = 14
        Me.withoutOrderLimitationCheckBox.Text = "Принимать заказы без товарных ограничений"
        Me.withoutOrderLimitationCheckBox.UseVisualStyleBackColor = True
        '
        'importNowButton
        '
        Me.importNowButton.BackColor = System.Drawing.SystemColors.Control
        Me.importNowButton.Location = New System.Drawing.Point(380, 384)
        Me.importNowButton.Name = "importNowButton"
        Me.importNowButton.Size = New System.Drawing.Size(150, 23)
        Me.importNowButton.TabIndex = 13
        Me.importNowButton.Text = "Импортировать сейчас"
        Me.importNowButton.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(285, 7)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(117, 13)
        Me.Label8.TabIndex = 11
        Me.Label8.Text = "Расписание импорта:"
        '
        'importScheduleControl
        '
        Me.importScheduleControl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.importScheduleControl.EditorTitle = "Расписание импорта с сервера"
        Me.importScheduleControl.Location = New System.Drawing.Point(289, DefaultSmtpPort)
        Me.importScheduleControl.Name = "importScheduleControl"
        Me.importScheduleControl.Size = New System.Drawing.Size(240, 105)
        Me.importScheduleControl.TabIndex = 10
        '
        'noticeTabPage
        '
        Me.noticeTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.noticeTabPage.Controls.Add(Me.smtpSslEnabledCheckBox)
        Me.noticeTabPage.Controls.Add(Me.Label27)
        Me.noticeTabPage.Controls.Add(Me.Label26)
        Me.noticeTabPage.Controls.Add(Me.Label25)
        Me.noticeTabPage.Controls.Add(Me.Label24)
        Me.noticeTabPage.Controls.Add(Me.Panel2)
        Me.noticeTabPage.Controls.Add(Me.Label23)
        Me.noticeTabPage.Controls.Add(Me.notifyManagerNewOrderCheckBox)
        Me.noticeTabPage.Controls.Add(Me.emailManagerNewClientTextBox)
        Me.noticeTabPage.Controls.Add(Me.notifyManagerNewClientCheckBox)
        Me.noticeTabPage.Controls.Add(Me.Label21)
        Me.noticeTabPage.Controls.Add(Me.emailPasswordTextBox)
        Me.noticeTabPage.Controls.Add(Me.smtpPortNumericUpDown)
        Me.noticeTabPage.Controls.Add(Me.Label20)
        Me.noticeTabPage.Controls.Add(Me.emailFromTextBox)
        Me.noticeTabPage.Controls.Add(Me.Label19)
        Me.noticeTabPage.Controls.Add(Me.smtpServerTextBox)
        Me.noticeTabPage.Controls.Add(Me.Label18)
        Me.noticeTabPage.Controls.Add(Me.notifyStatusChangedByEmailCheckBox)
        Me.noticeTabPage.Location = New System.Drawing.Point(4, 22)
        Me.noticeTabPage.Name = "noticeTabPage"
        Me.noticeTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.noticeTabPage.Size = New System.Drawing.Size(536, 413)
        Me.noticeTabPage.TabIndex = 4
        Me.noticeTabPage.Text = "Уведомления"
        '
        'smtpSslEnabledCheckBox
        '
        Me.smtpSslEnabledCheckBox.AutoSize = True
        Me.smtpSslEnabledCheckBox.Location = New System.Drawing.Point(262, 48)
        Me.smtpSslEnabledCheckBox.Name = "smtpSslEnabledCheckBox"
        Me.smtpSslEnabledCheckBox.Size = New System.Drawing.Size(93, 17)
        Me.smtpSslEnabledCheckBox.TabIndex = 51
        Me.smtpSslEnabledCheckBox.Text = "SSL Включен"
        Me.smtpSslEnabledCheckBox.UseVisualStyleBackColor = True
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label27.ForeColor = System.Drawing.Color.Red
        Me.Label27.Location = New System.Drawing.Point(8, 387)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(14, 16)
        Me.Label27.TabIndex = 17
        Me.Label27.Text = "*"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label26.ForeColor = System.Drawing.Color.Red
        Me.Label26.Location = New System.Drawing.Point(207, 7)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(14, 16)
        Me.Label26.TabIndex = 16
        Me.Label26.Text = "*"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(22, 387)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(442, 13)
        Me.Label25.TabIndex = 15
        Me.Label25.Text = "Дополнительно используется для восстановления пароля партнера в Веб магазине."
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(6, 7)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(205, 13)
        Me.Label24.TabIndex = 14
        Me.Label24.Text = "Отправка уведомления о регистрации."
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.useEmailManagerFromContractRadioButton)
        Me.Panel2.Controls.Add(Me.useEmailManagerRadioButton)
        Me.Panel2.Controls.Add(Me.emailManagerNewOrderTextBox)
        Me.Panel2.Location = New System.Drawing.Point(20, 206)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(476, 55)
        Me.Panel2.TabIndex = 13
        '
        'useEmailManagerFromContractRadioButton
        '
        Me.useEmailManagerFromContractRadioButton.AutoSize = True
        Me.useEmailManagerFromContractRadioButton.Location = New System.Drawing.Point(3, 28)
        Me.useEmailManagerFromContractRadioButton.Name = "useEmailManagerFromContractRadioButton"
        Me.useEmailManagerFromContractRadioButton.Size = New System.Drawing.Size(259, 17)
        Me.useEmailManagerFromContractRadioButton.TabIndex = 2
        Me.useEmailManagerFromContractRadioButton.TabStop = True
        Me.useEmailManagerFromContractRadioButton.Text = "E-mail торгового агента из договора партнера"
        Me.useEmailManagerFromContractRadioButton.UseVisualStyleBackColor = True
        '
        'useEmailManagerRadioButton
        '
        Me.useEmailManagerRadioButton.AutoSize = True
        Me.useEmailManagerRadioButton.Location = New System.Drawing.Point(3, 3)
        Me.useEmailManagerRadioButton.Name = "useEmailManagerRadioButton"
        Me.useEmailManagerRadioButton.Size = New System.Drawing.Size(117, 17)
        Me.useEmailManagerRadioButton.TabIndex = 0
        Me.useEmailManagerRadioButton.TabStop = True
        Me.useEmailManagerRadioButton.Text = "E-mail менеджера:"
        Me.useEmailManagerRadioButton.UseVisualStyleBackColor = True
        '
        'emailManagerNewOrderTextBox
        '
        Me.emailManagerNewOrderTextBox.Location = New System.Drawing.Point(126, 2)
        Me.emailManagerNewOrderTextBox.Name = "emailManagerNewOrderTextBox"
        Me.emailManagerNewOrderTextBox.Size = New System.Drawing.Size(157, 20)
        Me.emailManagerNewOrderTextBox.TabIndex = 1
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(22, 160)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(99, 13)
        Me.Label23.TabIndex = 12
        Me.Label23.Text = "E-mail менеджера:"
        '
        'notifyManagerNewOrderCheckBox
        '
        Me.notifyManagerNewOrderCheckBox.AutoSize = True
        Me.notifyManagerNewOrderCheckBox.Location = New System.Drawing.Point(6, 182)
        Me.notifyManagerNewOrderCheckBox.Name = "notifyManagerNewOrderCheckBox"
        Me.notifyManagerNewOrderCheckBox.Size = New System.Drawing.Size(349, 17)
        Me.notifyManagerNewOrderCheckBox.TabIndex = 3
        Me.notifyManagerNewOrderCheckBox.Text = "Отправлять менеджеру уведомление о новом заказе партнера"
        Me.notifyManagerNewOrderCheckBox.UseVisualStyleBackColor = True
        '
        'emailManagerNewClientTextBox
        '
        Me.emailManagerNewClientTextBox.Location = New System.Drawing.Point(146, 157)
        Me.emailManagerNewClientTextBox.Name = "emailManagerNewClientTextBox"
        Me.emailManagerNewClientTextBox.Size = New System.Drawing.Size(157, 20)
        Me.emailManagerNewClientTextBox.TabIndex = 2
        '
        'notifyManagerNewClientCheckBox
        '
        Me.notifyManagerNewClientCheckBox.AutoSize = True
        Me.notifyManagerNewClientCheckBox.Location = New System.Drawing.Point(6, 134)
        Me.notifyManagerNewClientCheckBox.Name = "notifyManagerNewClientCheckBox"
        Me.notifyManagerNewClientCheckBox.Size = New System.Drawing.Size(380, 17)
        Me.notifyManagerNewClientCheckBox.TabIndex = 1
        Me.notifyManagerNewClientCheckBox.Text = "Отправлять менеджеру уведомление о регистрации нового партнера"
        Me.notifyManagerNewClientCheckBox.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(169, 68)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(48, 13)
        Me.Label21.TabIndex = 7
        Me.Label21.Text = "Пароль:"
        '
        'emailPasswordTextBox
        '
        Me.emailPasswordTextBox.Location = New System.Drawing.Point(172, 85)
        Me.emailPasswordTextBox.MaxLength = 50
        Me.emailPasswordTextBox.Name = "emailPasswordTextBox"
        Me.emailPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.emailPasswordTextBox.Size = New System.Drawing.Size(157, 20)
        Me.emailPasswordTextBox.TabIndex = 7
        Me.emailPasswordTextBox.UseSystemPasswordChar = True
        '
        'smtpPortNumericUpDown
        '
        Me.smtpPortNumericUpDown.Location = New System.Drawing.Point(172, 46)
        Me.smtpPortNumericUpDown.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.smtpPortNumericUpDown.Name = "smtpPortNumericUpDown"
        Me.smtpPortNumericUpDown.Size = New System.Drawing.Size(77, 20)
        Me.smtpPortNumericUpDown.TabIndex = 5
        Me.smtpPortNumericUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.smtpPortNumericUpDown.Value = New Decimal(New Integer() {DefaultSmtpPort, 0, 0, 0})
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(169, 29)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(35, 13)
        Me.Label20.TabIndex = 5
        Me.Label20.Text = "Порт:"
        '
        'emailFromTextBox
        '
        Me.emailFromTextBox.Location = New System.Drawing.Point(6, 85)
        Me.emailFromTextBox.MaxLength = 50
        Me.emailFromTextBox.Name = "emailFromTextBox"
        Me.emailFromTextBox.Size = New System.Drawing.Size(157, 20)
        Me.emailFromTextBox.TabIndex = 6
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(5, 68)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(105, 13)
        Me.Label19.TabIndex = 3
        Me.Label19.Text = "E-mail отправителя:"
        '
        'smtpServerTextBox
        '
        Me.smtpServerTextBox.Location = New System.Drawing.Point(6, 45)
        Me.smtpServerTextBox.MaxLength = 255
        Me.smtpServerTextBox.Name = "smtpServerTextBox"
        Me.smtpServerTextBox.Size = New System.Drawing.Size(157, 20)
        Me.smtpServerTextBox.TabIndex = 4
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(3, 29)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(79, 13)
        Me.Label18.TabIndex = 1
        Me.Label18.Text = "SMTP-сервер:"
        '
        'notifyStatusChangedByEmailCheckBox
        '
        Me.notifyStatusChangedByEmailCheckBox.AutoSize = True
        Me.notifyStatusChangedByEmailCheckBox.Location = New System.Drawing.Point(6, 111)
        Me.notifyStatusChangedByEmailCheckBox.Name = "notifyStatusChangedByEmailCheckBox"
        Me.notifyStatusChangedByEmailCheckBox.Size = New System.Drawing.Size(429, 17)
        Me.notifyStatusChangedByEmailCheckBox.TabIndex = 0
        Me.notifyStatusChangedByEmailCheckBox.Text = "Отправлять партнерам уведомление при измении статуса веб заказа по e-mail"
        Me.notifyStatusChangedByEmailCheckBox.UseVisualStyleBackColor = True
        '
        'infoToolTip
        '
        Me.infoToolTip.AutoPopDelay = 5000
        Me.infoToolTip.InitialDelay = 100
        Me.infoToolTip.ReshowDelay = 500
        '
        'WebMagazinForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.webMagazinTabControl)
        Me.Controls.Add(Me.cancelCreateOrChangeButton)
        Me.Controls.Add(Me.createOrChangeButton)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.Name = "WebMagazinForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "1"
        CType(Me.mySqlPortNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.webMagazinTabControl.ResumeLayout(False)
        Me.commonTabPage.ResumeLayout(False)
        Me.commonTabPage.PerformLayout()
        CType(Me.ftpPortNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.exportTabPage.ResumeLayout(False)
        Me.exportTabPage.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.importTabPage.ResumeLayout(False)
        Me.importTabPage.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.noticeTabPage.ResumeLayout(False)
        Me.noticeTabPage.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.smtpPortNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.marketUsersBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
