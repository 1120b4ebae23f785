Imports GaldaTix.Utils.Db
Imports System.Data.SqlClient
Imports GaldaTix.Utils
Imports GaldaTix.MarketService.Remoting
Imports GaldaTix.Utils.MarketExchange
Imports GaldaTix.Utils.Cryptography
Imports System.Text
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.Security
Imports GaldaTix.Remoting.MarketExchange
Imports GaldaTix.Remoting.MarketExchange.Client
Imports System.Transactions
Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' Edits one market exchange schema in a dialog. On load the form checks that the database supports
''' schemas, then fills the controls from a reference schema, which is read by id or built with
''' defaults for a new one. It also loads the market users, partners, contracts and the export and
''' import schedule grids. Each edit handler calls DetectChanges, which compares the reference with
''' a schema rebuilt from the controls, the separately held encrypted passwords and a sticky
''' schedule flag, then updates the title asterisk and the save button. The inControlUpdate flag
''' must be True whenever code sets controls, so their events do not re-run that comparison on
''' half-filled state. Saving writes the schema, updates the owner's tree node, asks the exchange
''' service over remoting to reload settings and closes the form, and a timer polls the last
''' exchange time of the selected schedule.
''' </summary>
Public Class MarketExchangeForm

#Region " Локальные типы"
    ''' <summary>
    ''' Pairs an integer code with a display name; ToString returns the name, so a list control
    ''' bound to these objects shows the name.
    ''' </summary>
    Private Class Filter
        Inherits Object
        ''' <summary>
        ''' Shared instance with code 0, built once per application domain and reused by every
        ''' reader.
        ''' </summary>
        Public Shared ReadOnly DefaultFilter As New Filter(0, "по умолчанию")
        Public Sub New(cod As Integer, name As String)
            _codValue = cod
            ' A Nothing name is stored as an empty string, so ToString and Name never return
            ' Nothing.
            _nameValue = If(name, String.Empty)
        End Sub
        Public ReadOnly Property Cod() As Integer
            Get
                Return _codValue
            End Get
        End Property
        Private ReadOnly _codValue As Integer

        Public ReadOnly Property Name() As String
            Get
                Return _nameValue
            End Get
        End Property
        Private ReadOnly _nameValue As String

        Public Overrides Function ToString() As String
            Return _nameValue
        End Function
    End Class
    
    ''' <summary>
    ''' Partner row bound to partnerComboBox, where ValueMember "Cod" and DisplayMember "Name" map
    ''' to these read-only properties.
    ''' </summary>
    Private Class Partner
        Public Sub New(cod As Integer, name As String)
            _codValue = cod
            _nameValue = If(name, String.Empty)
        End Sub
        Public ReadOnly Property Cod() As Integer
            Get
                Return _codValue
            End Get
        End Property
        Private ReadOnly _codValue As Integer

        Public ReadOnly Property Name() As String
            Get
                Return _nameValue
            End Get
        End Property
        Private ReadOnly _nameValue As String
        Public Overrides Function ToString() As String
            Return _nameValue
        End Function
    End Class

    ''' <summary>
    ''' Contract row bound to contractComboBox; besides code and name it carries the sender id that
    ''' the form shows in SenderIdLabel after a contract is chosen.
    ''' </summary>
    Private Class Contract
        ''' <summary>
        ''' LoadContracts fills senderId from the "Партнерский код нашей фирмы" column; other
        ''' callers may omit it and get an empty string.
        ''' </summary>
        Public Sub New(cod As Integer, name As String, Optional ByVal senderId As String = "")
            _codValue = cod
            _nameValue = If(name, String.Empty)
            _senderId = senderId
        End Sub
        Public ReadOnly Property Cod() As Integer
            Get
                Return _codValue
            End Get
        End Property
        Private ReadOnly _codValue As Integer

        Public ReadOnly Property Name() As String
            Get
                Return _nameValue
            End Get
        End Property
        Private ReadOnly _nameValue As String

        Public ReadOnly Property SenderId() As String
            Get
                Return _senderId
            End Get
        End Property
        Private ReadOnly _senderId As String

        Public Overrides Function ToString() As String
            Return _nameValue
        End Function
    End Class
#End Region


    ''' <summary>
    ''' The schedule id is formatted into {0} by MsSqlExtension.ExecuteReaderFmt in
    ''' GetLastExecuteTime; the NOLOCK hint lets the timer's poll read without waiting on locks held
    ''' by the running exchange.
    ''' </summary>
    Private Const GetLastExecuteTimeQuery As String = "select top 1 [Время последнего обмена] " & _
        "from [Схемы обмена расписания] (NOLOCK) " & _
        "where [Код записи]={0}"

    ' флаг контроля за событиями изменения компонент на форме
    ' true - обновление компонент и не обрабатывать их события
    Private inControlUpdate As Boolean = True

    ''' <summary>
    ''' Opens an existing schema by id with no tree node and createNew left False; inControlUpdate
    ''' starts True so events raised inside InitializeComponent are ignored, and it is cleared only
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal id As Integer)
        _id = id
        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        inControlUpdate = False
    End Sub

    ''' <summary>
    ''' Used from the tree: parentNode is the node to add to or rename after saving, and
    ''' createNewValue chooses between inserting a new schema and updating the one with idValue.
    ''' </summary>
    Public Sub New(ByVal parentNode As System.Windows.Forms.TreeNode, ByVal idValue As Integer, ByVal createNewValue As Boolean)
        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()
        inControlUpdate = False
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        _parentNode = parentNode
        _id = idValue
        _createNew = createNewValue
    End Sub

    Private _id As Integer
    Private _parentNode As System.Windows.Forms.TreeNode
    Private _createNew As Boolean
    ''' <summary>
    ''' Placeholder text put into WebServicePasswordTextBox instead of the real password;
    ''' webServicePasswordTextBox_Validated treats this exact text as "unchanged" and keeps the
    ''' stored encrypted password.
    ''' </summary>
    Private Const PasswordString As String = "password"
    ''' <summary>
    ''' Standard SMTP port, used only as the default for a newly created schema.
    ''' </summary>
    Private Const DefaultSmtpPort As Integer = 25

    ''' <summary>
    ''' Schema as loaded from the database (or the defaults for a new one); it is the baseline for
    ''' change detection and the object that performs Insert, Update and schedule removal.
    ''' </summary>
    Private _referenceMarketExchangeSchema As MarketExchangeSchema
    Private _haveScheduleChangedValue As Boolean = False
    ''' <summary>
    ''' Latches: once set True it stays True for the life of the form and later False assignments
    ''' are ignored, so cancelling one schedule dialog cannot hide an earlier add, edit or delete.
    ''' </summary>
    Private Property HaveScheduleChanged As Boolean
        Get
            Return _haveScheduleChangedValue
        End Get
        Set(ByVal value As Boolean)
            If _haveScheduleChangedValue Then
                Return
            End If
            If Not value Then
                Return
            End If
            _haveScheduleChangedValue = value
        End Set
    End Property

    Private _haveChangesValue As Boolean
    ''' <summary>
    ''' Setting the same value is a no-op; the title and save button follow this only when
    ''' DetectChanges calls UpdateTitle and UpdateChangeButton.
    ''' </summary>
    Private Property HaveChanges As Boolean
        Get
            Return _haveChangesValue
        End Get
        Set(ByVal value As Boolean)
            If value = _haveChangesValue Then
                Return
            End If
            _haveChangesValue = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh schema on every read from the current control values and the held passwords,
    ''' so two reads in a row are two separate objects. Fields with no control here (PriceListId,
    ''' FullExportPeriod, proxy host, port and login) are copied from the reference. No selected
    ''' market user gives id 0, and decimal separator index 1 means comma. Email fields come from
    ''' _emailSettings once the email dialog was confirmed, otherwise from the reference.
    ''' </summary>
    Private ReadOnly Property EditMarketExchangeSchema() As MarketExchangeSchema
        Get
            ' Поля, которых нет на форме, остаются как в базе.
            With _referenceMarketExchangeSchema
                Return New MarketExchangeSchema(exchangeActiveCheckBox.Checked, schemaNameTextBox.Text, _contractId, _
                                            .PriceListId, If(marketUserComboBox.SelectedIndex <> -1, CInt(marketUserComboBox.SelectedValue), 0), _
                                            _userPassword, syncFolderPathTextBox.Text, .FullExportPeriod,
                                            Decimal.ToInt32(depthDeleteOldDocsNumericUpDown.Value), decimalSeparatorComboBox.SelectedIndex = 1, _
                                            If(_emailSettings Is Nothing, .EmailAddress, _emailSettings.EmailAddress.Address),
                                            If(_emailSettings Is Nothing, .EmailSenderAddress, _emailSettings.EmailSenderAddress.Address),
                                            If(_emailSettings Is Nothing, .SmtpServer, _emailSettings.SmtpServer),
                                            If(_emailSettings Is Nothing, .SmtpPort, _emailSettings.SmtpPort),
                                            If(_emailSettings Is Nothing, .SmtpLogin, _emailSettings.SmtpLogin), _emailSmtpPassword,
                                            If(_emailSettings Is Nothing, .SmtpIsSslEnabled, _emailSettings.SmtpIsSslEnabled), _
                                            WebServiceLoginTextBox.Text, _webServicePassword, WebServiceUrlTextBox.Text, _
                                            .ProxyHost, .ProxyPort, .ProxyLogin, _proxyPassword
                                            )
            End With
        End Get
    End Property

    ''' <summary>
    ''' Market users bound to marketUserComboBox; indexes in this list are the combo indexes used by
    ''' _currentMarketUser and SafeMarketUser.
    ''' </summary>
    Private _marketUsers As BindingList(Of MarketUser)
    ''' <summary>
    ''' Encrypted password of the chosen market user; Nothing means no password is known yet, which
    ''' CheckMarketUserPassword rejects for an active schema.
    ''' </summary>
    Private _userPassword As CryptData
    ''' <summary>
    ''' Combo index of the market user whose password was last accepted, or -1; used to revert the
    ''' combo when a new user's password entry fails.
    ''' </summary>
    Private _currentMarketUser As Integer

    Private _filterId As Integer
    Private _savedFilterTovar As BindingList(Of Filter)

    ''' <summary>
    ''' Contract id that goes into EditMarketExchangeSchema; set from the reference on load and from
    ''' contractComboBox afterwards, 0 when none is selected.
    ''' </summary>
    Private _contractId As Integer
    ''' <summary>
    ''' Partner derived from the stored contract on load, then from partnerComboBox; it only drives
    ''' which contracts are listed.
    ''' </summary>
    Private _partnerId As Integer
    Private _priceListId As Integer

    ''' <summary>
    ''' Encrypted SMTP password compared against the reference in HaveSmtpPasswordChanges; taken
    ''' from the reference on load and from the email dialog after OK.
    ''' </summary>
    Private _emailSmtpPassword As CryptData
    ' Настройки почты из диалога; Nothing - как в базе.
    Private _emailSettings As EmailSettings
    ''' <summary>
    ''' Encrypted web service and proxy passwords are held here rather than in text boxes, so they
    ''' can be compared and saved without showing plain text.
    ''' </summary>
    Private _webServicePassword As CryptData
    Private _proxyPassword As CryptData

    Private _partners As BindingList(Of Partner)
    Private _contracts As BindingList(Of Contract)

    ''' <summary>
    ''' Created anew by each InitRemoting call and disposed by DoneRemoting in a Finally block of
    ''' the same caller.
    ''' </summary>
    Private _marketExchangeService As MarketExchangeService

    '' <summary> '
    '' Загружает данные Схемы обмена в форму.
    '' </summary> '
    '' <returns>Возвращает False если загрузить не удалось.</returns> '
    Private Function FillMarketExchange() As Boolean
        ' Users are loaded first because SafeMarketUser and the combo selection below depend on
        ' _marketUsers; an empty or failed user list stops the whole load.
        If Not LoadMarketUsers() Then
            Return False
        End If

        If _createNew Then
            ' Defaults for a new schema, by the argument order used in EditMarketExchangeSchema:
            ' inactive, a free generated name, no contract, price list or user, empty passwords,
            ' full export period 30, old document delete period 30, dot separator, no email, SMTP
            ' port 25, no SSL, and no web service or proxy settings.
            _referenceMarketExchangeSchema = New MarketExchangeSchema(False, NewExchangeSchemaName, 0, _
                                                                      0, 0, CryptData.Empty, String.Empty, _
                                                                      30, 30, False, _
                                                                      String.Empty, String.Empty, String.Empty, DefaultSmtpPort, _
                                                                      String.Empty, CryptData.Empty, False, _
                                                                      String.Empty, CryptData.Empty, String.Empty, _
                                                                      String.Empty, 0, String.Empty, CryptData.Empty
                                                                     )
        Else
            Try
                _referenceMarketExchangeSchema = MarketExchangeSchema.SelectById(Conf.ServiceConnectionString, _id)
            Catch ex As Exception
                ' On a read failure the form shows the error and closes itself; Load also sees
                ' False and calls Close.
                FormExtension.ErrorBox(Me, "Ошибка чтения Схемы обмена '" & If(_referenceMarketExchangeSchema IsNot Nothing, _referenceMarketExchangeSchema.Name, String.Empty) & "'.", ex)
                Me.Close()
                Return False
            End Try
        End If

        With _referenceMarketExchangeSchema
            exchangeActiveCheckBox.Checked = .Active
            schemaNameTextBox.Text = .Name
            syncFolderPathTextBox.Text = .SyncFolderPath           
            decimalSeparatorComboBox.SelectedIndex = If(.UseCommaDecimalSeparator, 1, 0)
            depthDeleteOldDocsNumericUpDown.Value = .OldDocsDeletePeriod
            ' The delete checkbox has no stored field of its own: a period of 30 checks and
            ' enables it, 0 clears and disables it.
            deleteOldDocsCheckBox.Checked = (depthDeleteOldDocsNumericUpDown.Value <> 0)
            depthDeleteOldDocsNumericUpDown.Enabled = deleteOldDocsCheckBox.Checked
            ' Converts the stored user id into a combo index; -1 when the id is 0 or the user no
            ' longer exists in the Market user list.
            _currentMarketUser = SafeMarketUser(.MarketUserId)
            _contractId = .ContractId
            _emailSmtpPassword = .SmtpPassword
            EmailTextBox.Text = .EmailAddress

            WebServiceUrlTextBox.Text = .WebServiceUrl
            WebServiceLoginTextBox.Text = .WebServiceLogin
            WebServicePasswordTextBox.Text = MarketExchangeForm.PasswordString
            _webServicePassword = .WebServicePassword

            _proxyPassword = .ProxyPassword

            ' The stored user password is kept only when its user was found; otherwise
            ' _userPassword is Nothing and the password button stays disabled until a user is
            ' chosen.
            If _currentMarketUser <> -1 Then
                changeMarketUserPasswordButton.Enabled = True
                _userPassword = .MarketUserPassword
            Else
                changeMarketUserPasswordButton.Enabled = False
                _userPassword = Nothing
            End If

            ' Runs while inControlUpdate is True (set by Load), and SelectionChangeCommitted is
            ' raised only by user action, so no password prompt appears here.
            marketUserComboBox.SelectedIndex = _currentMarketUser


            ' The grids were switched to AutoGenerateColumns False in Load before these
            ' assignments, so only the designer's columns are shown.
            ExportSchedulesDataGridView.DataSource = .ExportSchedules
            ImportSchedulesDataGridView.DataSource = .ImportSchedules

        End With
        Return True
    End Function

    ''' <summary>
    ''' Tries "Схема обмена 1", "Схема обмена 2" and so on until WebMagazin.Exists reports no match;
    ''' for example, if names 1 and 2 are taken, it returns "Схема обмена 3".
    ''' </summary>
    Private Shared Function NewExchangeSchemaName() As String
        Dim name As String = String.Empty
        Dim i As Integer = 1
        While True
            name = "Схема обмена " & i
            If WebMagazin.Exists(Conf.ServiceConnectionString, name, 0) Then
                i = i + 1
            Else
                Return name
            End If
        End While
        Return name
    End Function

    ''' <summary>
    ''' Reads users with the WebMagazin_SelectMarketUsers resource query into a DataTable; a failed
    ''' query or an empty result shows an error and returns False, which stops the form from
    ''' loading.
    ''' </summary>
    Private Function LoadMarketUsers() As Boolean
        Try
            Dim users As New DataTable
            Using da As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketUsers, Conf.ServiceConnectionString)
                da.Fill(users)
            End Using
            _marketUsers = New BindingList(Of MarketUser)
            For Each user As DataRow In users.Rows
                _marketUsers.Add(New MarketUser(CInt(user("Код пользователя")), CStr(user("Имя пользователя"))))
            Next user
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка получения списка пользователей Маркета", ex)
            Return False
        End Try

        If _marketUsers.Count = 0 Then
            FormExtension.ErrorBox(Me, "Не существуют пользователи программы Маркет." & vbCrLf & _
                            "Создание или изменение Схемы обмена невозможно!")
            Return False
        End If

        ' DisplayMember and ValueMember are set before DataSource, so the combo shows names and
        ' SelectedValue returns the user code as soon as it is bound.
        marketUserComboBox.DisplayMember = "Name"
        marketUserComboBox.ValueMember = "Cod"
        marketUserComboBox.DataSource = _marketUsers

        Return True
    End Function

    ''' <summary>
    ''' Returns the list index of the user with this code, or -1 for codes of zero or less or codes
    ''' not in the list; for example, with codes 5 and 9 loaded, code 9 gives 1 and code 7 gives -1.
    ''' </summary>
    Private Function SafeMarketUser(ByVal cod As Integer) As Integer
        If cod <= 0 Then
            Return -1
        End If
        For i As Integer = 0 To _marketUsers.Count - 1
            If _marketUsers(i).Cod = cod Then
                Return i
            End If

        Next i
        Return -1
    End Function

    ''' <summary>
    ''' OrElse stops at the first difference, so the more costly comparison of the full schema is
    ''' skipped when a schedule already changed. If a comparison throws, the error is shown and
    ''' HaveChanges keeps its previous value, but the title and button are still refreshed.
    ''' </summary>
    Private Sub DetectChanges()
        Try
            HaveChanges = _haveScheduleChangedValue OrElse
                          _referenceMarketExchangeSchema.HaveChanges(EditMarketExchangeSchema) OrElse
                          HaveUserKeyChanges() OrElse
                          HaveSmtpPasswordChanges() OrElse _
                          HaveWebServicePasswordChanges() OrElse _
                          HaveProxyPasswordChanges()
           
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Error checking changes:" & ex.Message)
        End Try
        UpdateTitle()
        UpdateChangeButton()
    End Sub

    ''' <summary>
    ''' The title uses the reference schema's name, not the edited one, followed by "*" while there
    ''' are unsaved changes.
    ''' </summary>
    Private Sub UpdateTitle()
        Dim sb As New StringBuilder
        sb.Append(_referenceMarketExchangeSchema.Name)
        If HaveChanges Then
            sb.Append("*")
        End If
        Me.Text = sb.ToString()
    End Sub

    Private Sub UpdateChangeButton()
        changeButton.Enabled = HaveChanges
    End Sub

    ''' <summary>
    ''' These four comparisons use CryptData's &lt;&gt; operator against the reference, because the
    ''' passwords are held in fields rather than in the controls that EditMarketExchangeSchema
    ''' reads.
    ''' </summary>
    Private Function HaveUserKeyChanges() As Boolean
        Return _referenceMarketExchangeSchema.MarketUserPassword <> _userPassword
    End Function

    Private Function HaveSmtpPasswordChanges() As Boolean
        Return _referenceMarketExchangeSchema.SmtpPassword <> _emailSmtpPassword
    End Function

    Private Function HaveWebServicePasswordChanges() As Boolean
        Return _referenceMarketExchangeSchema.WebServicePassword <> _webServicePassword
    End Function

    Private Function HaveProxyPasswordChanges() As Boolean
        Return _referenceMarketExchangeSchema.ProxyPassword <> _proxyPassword
    End Function

    ''' <summary>
    ''' Преобразует время к строке UTC, если время равно DateTime.MinValue возвращает пустую строку.
    ''' </summary>
    Private Function PrintUtcTime(ByVal time As Date) As String
        ' DateTime.MinValue marks "never exchanged" and is shown as an empty label.
        If time = DateTime.MinValue Then
            Return String.Empty
        End If
        ' The stored value is taken as UTC whatever its Kind by rebuilding it from its ticks, then
        ' shown in local time; for example, 10:00 stored becomes 13:00 on a machine at UTC+3.
        Dim utcTime As Date = New Date(time.Ticks, DateTimeKind.Utc)
        Return Formater.ToString(utcTime.ToLocalTime(), DateTimeFormat.LocalDateTime1, ".")
    End Function

    ''' <summary>
    ''' Asks for the account password, then grants that account the log-on-as-a-service right in the
    ''' current user's domain. Cancel or a failed grant returns False and leaves _userPassword
    ''' unchanged. Only on success is the password stored, encrypted, for saving with the schema.
    ''' </summary>
    Private Function EnterUserPassword(ByVal userName As String) As Boolean
        Using dlg As New UserPasswordForm(userName)
            If dlg.ShowDialog(Me) = DialogResult.Cancel Then
                Return False
            End If
            Dim domain As String = SystemInformation.UserDomainName
            Try
                SecUtils.AddAccountRights(userName, domain, dlg.Password, Privilege.ServiceLogonName)
                FormExtension.InfoBox(Me, "Учетной записи {0}@{1} было предоставлено право входа в качестве службы.", userName, domain)
            Catch ex As Exception
                Dim message1 As String = String.Format("Не могу предоставить учетной записи {0}@{1} право входа в качестве службы.", userName, domain)
                FormExtension.ErrorBox(Me, message1, ex)
                Return False
            End Try
            _userPassword = CryptUtils.EncryptString(dlg.Password)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' The tab switch runs with inControlUpdate set, so handlers that check the flag ignore events
    ''' raised while switching.
    ''' </summary>
    Private Sub SwithToCommonTabPage()
        inControlUpdate = True
        If Not exchangeTabControl.SelectedTab.Equals(commonTabPage) Then
            exchangeTabControl.SelectedTab = commonTabPage
        End If
        inControlUpdate = False

    End Sub

    ''' <summary>
    ''' Focuses the password button and queues an Enter keystroke, so the button's Click handler
    ''' opens the password dialog as if the user had pressed it.
    ''' </summary>
    Private Sub PressChangeUserPasswordButton()
        SwithToCommonTabPage()
        changeMarketUserPasswordButton.Focus()
        SendKeys.Send("{ENTER}")
    End Sub

    ''' <summary>
    ''' On failure the user is taken to the common tab and the user drop-down is opened, so the
    ''' missing choice can be made at once.
    ''' </summary>
    Private Function CheckMarketUser() As Boolean
        If marketUserComboBox.SelectedValue <> 0 Then
            Return True
        End If
        FormExtension.ErrorBox(Me, "Не выбран 'Пользователь Маркет' на закладке 'Общие'." & vbCrLf &
                        "Изменение схемы '" & _referenceMarketExchangeSchema.Name & "' не возможно!")
        SwithToCommonTabPage()
        ShowComboBoxDropDownList(marketUserComboBox)
        Return False
    End Function

    Private Function CheckMarketUserPassword() As Boolean
        If _userPassword IsNot Nothing Then
            Return True
        End If
        FormExtension.ErrorBox(Me, "Не введен пароль для 'Пользователь Маркета' на закладке 'Общие'." & vbCrLf &
                        "Изменение схемы '" & _referenceMarketExchangeSchema.Name & "' не возможно!")
        PressChangeUserPasswordButton()
        Return False
    End Function

    ''' <summary>
    ''' Running an exchange now needs the saved settings to be what the service has, so both
    ''' conditions are required; the action word is inserted into the message with a suffix
    ''' appended.
    ''' </summary>
    Private Function CanDoImportExportNow(ByVal action As String) As Boolean
        If Not HaveChanges AndAlso exchangeActiveCheckBox.Checked Then Return True
        FormExtension.InfoBox(Me, "Для {0}а сейчас необходимо выполнить условия:" & vbCrLf &
                       "1. Изменения должны быть подтверждены" & vbCrLf &
                       "2. Обмен должен быть включен", action)
        Return False
    End Function

    ''' <summary>
    ''' showException chooses between a visible error and a silent False; RefreshService passes
    ''' False and the run-now buttons pass True.
    ''' </summary>
    Private Function InitRemoting(ByVal showException As Boolean) As Boolean
        Try
            _marketExchangeService = New MarketExchangeService()
        Catch ex As Exception
            If showException Then
                FormExtension.ErrorBox(Me, "Не могу подключиться к службе 'Служба обмена'" & vbCrLf &
                            "Попробуйте перезапустить службу." & vbCrLf & vbCrLf &
                            ex.GetType.ToString & " " & ex.Message, "Ошибка")
            End If
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Tells the running exchange service that this schema's settings changed for the active base;
    ''' if the service cannot be reached it returns quietly, and the Finally disposes the connection
    ''' on every path after a successful connect.
    ''' </summary>
    Public Sub RefreshService()
        If Not InitRemoting(False) Then
            Return
        End If
        Try
            _marketExchangeService.SettingsChange(Conf.ActiveBaseName, _id)
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Не удалось сообщить службе об изменениях." & vbCrLf & _
                            "Попробуйте перезапустить службу.", ex)
            Return
        Finally
            DoneRemoting()
        End Try
    End Sub


    ''' <summary>
    ''' Dispose errors are swallowed so cleanup in a Finally block cannot replace the exception or
    ''' result of the call it follows.
    ''' </summary>
    Private Sub DoneRemoting()
        Try
            _marketExchangeService.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
    End Sub

    Private Sub MarketExchangeForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' An unsupported database closes the form; if the check itself throws, the error is
            ' shown and loading continues.
            If Not MarketExchangeSchema.IsSupported(Conf.ServiceConnectionString) Then
                FormExtension.ErrorBox(Me, "Для поддержки Схемы обмена '" & If(_referenceMarketExchangeSchema IsNot Nothing, _referenceMarketExchangeSchema.Name, String.Empty) & "' требуется обновить Маркет!")
                Me.Close()
                Return
            End If
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка проверки на совместимость Схемы обмена '" & If(_referenceMarketExchangeSchema IsNot Nothing, _referenceMarketExchangeSchema.Name, String.Empty) & "'.", ex)
        End Try

        ExportSchedulesDataGridView.AutoGenerateColumns = False
        ImportSchedulesDataGridView.AutoGenerateColumns = False

        ' Every control set during filling would raise change events; the flag holds them back
        ' until DetectChanges runs once at the end on a complete state.
        inControlUpdate = True
        If Not FillMarketExchange() Then
            inControlUpdate = False
            Me.Close()
            Return
        End If
        If Not LoadPartnersAndContracts() Then
            inControlUpdate = False
            Me.Close()
            Return
        End If
        ' A new schema has no id yet, so the main button is labelled as save and adding import
        ' schedules is disabled.
        If _createNew Then
            changeButton.Text = "Сохранить"
            addImportScheduleButton.Enabled = False
        End If
        importDatePicker.Value = Now.Date
        DetectChanges()
        inControlUpdate = False
    End Sub

#Region " Обработка на изменения "

    Private Sub NumericUpDown_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles _
            depthDeleteOldDocsNumericUpDown.ValueChanged
        If inControlUpdate Then
            Return
        End If
        ' Setting the period to 0 clears the checkbox; its handler then disables the spinner,
        ' keeps the value at 0 and runs DetectChanges, and this handler runs DetectChanges again.
        If (sender.Equals(depthDeleteOldDocsNumericUpDown)) Then
            If (depthDeleteOldDocsNumericUpDown.Value = 0) Then
                deleteOldDocsCheckBox.Checked = False
            End If
        End If
        DetectChanges()
    End Sub

    Private Sub CheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles _
            exchangeActiveCheckBox.CheckedChanged, deleteOldDocsCheckBox.CheckedChanged
        If inControlUpdate Then
            Return
        End If
        ' Checking the box gives a default period of 7, unchecking sets 0. The value is set under
        ' inControlUpdate so NumericUpDown_ValueChanged does not react and clear the box again.
        If sender.Equals(deleteOldDocsCheckBox) Then
            inControlUpdate = True
            depthDeleteOldDocsNumericUpDown.Enabled = deleteOldDocsCheckBox.Checked
            depthDeleteOldDocsNumericUpDown.Value = If(deleteOldDocsCheckBox.Checked, 7, 0)
            inControlUpdate = False
        End If
        DetectChanges()
    End Sub

    Private Sub changeMarketUserPasswordButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles _
            changeMarketUserPasswordButton.Click

        ' Uses the selected user's name; the change is recorded only when a password was entered
        ' and the service right was granted.
        If EnterUserPassword(DirectCast(marketUserComboBox.SelectedItem, MarketUser).Name) Then
            DetectChanges()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Focus first, so the opened list belongs to the active control.
    ''' </summary>
    Private Shared Sub ShowComboBoxDropDownList(ByVal cbx As ComboBox)
        cbx.Focus()
        cbx.DroppedDown = True
    End Sub

    Private Sub changeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles changeButton.Click
        ' An inactive schema may be saved without a user password, so a missing one becomes
        ' CryptData.Empty. An active schema must have a user and a password; if the reference has
        ' no schedules it is switched off, and the checkbox event records that change.
        If Not exchangeActiveCheckBox.Checked Then
            If _userPassword Is Nothing Then
                _userPassword = CryptData.Empty
            End If
        Else
            If Not CheckMarketUser() OrElse
               Not CheckMarketUserPassword() Then
                Return
            End If
            If _referenceMarketExchangeSchema.Schedules Is Nothing OrElse
                _referenceMarketExchangeSchema.Schedules.Count < 1 Then
                exchangeActiveCheckBox.Checked = False
            End If
        End If

        ' Nothing is written unless the user answers Yes.
        Dim question As String = If(_createNew, "Создать новую Схему Обмена?", "Изменить Схему Обмена?")
        If FormExtension.AskBoxYesNo(Me, question) = DialogResult.No Then
            Return
        End If

        If _referenceMarketExchangeSchema.FullExportPeriod <> EditMarketExchangeSchema.FullExportPeriod _
            And EditMarketExchangeSchema.FullExportPeriod > 92 Then
            FormExtension.InfoBox(Me, "Выбран период полной выгрузки больше 92 дня." & vbCrLf & _
                           "При этом будут выгружены только документы за последние 92 дня от даты выгрузки." & vbCrLf & vbCrLf & _
                           "Продолжить?")
        End If

        If _createNew Then
            'схема новая - создаем
            Try
                ' Id and Name are read back from the reference after Insert, and the owner form
                ' (cast to menu) adds the new node under _parentNode.
                With _referenceMarketExchangeSchema
                    .Insert(Conf.ServiceConnectionString, EditMarketExchangeSchema)
                    CType(Me.Owner, menu).AddTreeNodeMarketExchange(_parentNode, .Id, .Name, .Active)
                End With
            Catch ex As Exception
                FormExtension.ErrorBox(Me, "Ошибка создания новой Схемы Обмена.", ex)
                Return
            End Try
        Else
            ' не новая - изменяем        
            Try
                ' The edited schema is built once here, so the same values go to Update and to the
                ' tree node text and state.
                Dim editSchema As MarketExchangeSchema = EditMarketExchangeSchema
                _referenceMarketExchangeSchema.Update(Conf.ServiceConnectionString, editSchema)
                MarketManager.menu.ChangeTreeNodeMarketExchange(_parentNode, _id, editSchema.Name, editSchema.Active)
            Catch ex As Exception
                ' On failure the form stays open with the edits intact, so the user can retry or
                ' cancel.
                FormExtension.ErrorBox(Me, String.Format("Ошибка изменения параметров Схемы обмена {0}.", EditMarketExchangeSchema.Name), ex)
                Return
            End Try
        End If
        ' Runs only after a successful insert or update, so the service is never told about
        ' settings that were not saved.
        RefreshService()
        Me.Close()
    End Sub

    Private Sub cancelEditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cancelEditButton.Click
        ' The confirmation is asked only when DetectChanges found differences; otherwise the form
        ' closes at once.
        If HaveChanges Then
            Dim message As String = "Настройки '" & EditMarketExchangeSchema.Name & "' изменены." & vbCrLf & _
                                    "Отменить изменения?"
            If FormExtension.AskBoxYesNo(Me, message) = DialogResult.No Then
                Return
            End If
        End If
        Me.Close()
    End Sub


#Region " Common Tab Page "

    Private Sub marketUserComboBox_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles marketUserComboBox.SelectionChangeCommitted
        If inControlUpdate Then
            Return
        End If
        ' Choosing a different user needs that user's password. If entry is cancelled or the right
        ' cannot be granted, the combo is put back to the previous index under inControlUpdate;
        ' re-selecting the current user asks for nothing.
        If marketUserComboBox.SelectedIndex <> -1 Then
            Dim user As MarketUser = _marketUsers(marketUserComboBox.SelectedIndex)
            If _currentMarketUser <> marketUserComboBox.SelectedIndex Then
                If Not EnterUserPassword(user.Name) Then
                    inControlUpdate = True
                    marketUserComboBox.SelectedIndex = _currentMarketUser
                    inControlUpdate = False
                Else
                    _currentMarketUser = marketUserComboBox.SelectedIndex
                End If
            End If
        End If
        DetectChanges()
    End Sub

#End Region

#Region " Export to Market Tab Page "

    Private Sub exportNowOrImportNowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles exportNowButton.Click, importNowButton.Click

        ' One handler serves both buttons; the sender decides between exporting and importing, and
        ' the action word is used in the messages.
        Dim isExportNow As Boolean = exportNowButton.Equals(sender)
        Dim action As String = If(isExportNow, "экспорт", "импорт")
        Dim succeed As Boolean = False

        If Not isExportNow And importForDateCheckBox.Checked Then
            Dim importmarketSchema As MarketImportSchema = CType(DirectCast(ImportSchedulesDataGridView.SelectedRows(0).DataBoundItem, MarketExchangeSchedule).LinkedSchema, MarketImportSchema)
            Using New WaitCursor(Me)
                FormExtension.InfoBox(Me, "{0} не выполнен.", Utils.Capitalize(action))
            End Using

            Return
        End If

        ' Requires saved settings and an active schema, because the service runs the schema as
        ' stored, not as edited here.
        If Not CanDoImportExportNow(action) Then
            Return
        End If

        ' The wait cursor covers connecting and all remote calls; the success message comes after
        ' the Using block so the normal cursor is back first.
        Using New WaitCursor(Me)
            If Not InitRemoting(True) Then
                Return
            End If
            Dim schema As GaldaTix.Remoting.MarketExchange.IMarketExchange = Nothing
            Try
                ' Asks the service for its loaded copy of the schema by the reference id; Nothing
                ' means the service does not know this schema.
                schema = _marketExchangeService.GetExchangeSchema(Conf.ActiveBaseName, _referenceMarketExchangeSchema.Id)
                If schema Is Nothing Then
                    FormExtension.ErrorBox(Me, "Не удалось получить схему обмена.")
                    Return
                End If
                If isExportNow Then
                    ' Each selected row's schedule is forced in turn; an exception stops the
                    ' remaining rows and shows one error for the whole action.
                    For Each rw As DataGridViewRow In ExportSchedulesDataGridView.SelectedRows
                        Dim es As MarketExchangeSchedule = rw.DataBoundItem
                        schema.ForceExport(es.Id)
                    Next
                Else
                    For Each rw As DataGridViewRow In ImportSchedulesDataGridView.SelectedRows
                        Dim es As MarketExchangeSchedule = rw.DataBoundItem
                        schema.ForceImport(es.Id)
                    Next
                End If

                succeed = True
            Catch ex As Exception
                Dim error_message As String = String.Format("Не удалось выполнить {0} сейчас." & vbCrLf & _
                                                            "Попробуйте перезапустить службу.", action)
                FormExtension.ErrorBox(Me, error_message, ex)
            Finally
                ' The Finally disposes the service connection on every path out of the Try,
                ' including the early Return when no schema is returned.
                schema = Nothing
                DoneRemoting()
            End Try

        End Using
        If succeed Then
            FormExtension.InfoBox(Me, "{0} выполнен.", Utils.Capitalize(action))
        End If
    End Sub

    Private Sub syncFolderPathBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles _
            syncFolderPathBrowseButton.Click
        ' The path and change state are touched only when the user confirms a folder.
        If folderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            syncFolderPathTextBox.Text = folderBrowserDialog1.SelectedPath
            DetectChanges()
        End If

    End Sub

    ''' <summary>
    ''' Has no Handles clause; it ignores changes made while the form fills its controls and
    ''' otherwise re-runs change detection.
    ''' </summary>
    Private Sub depthOfFullExportNumericUpDown_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If inControlUpdate Then
            Return
        End If
        DetectChanges()
    End Sub

    ''' <summary>
    ''' The partner is derived from the stored contract with the SelectPartnerFromContract query;
    ''' any failure there is swallowed and leaves _partnerId at 0, so the partner and contract
    ''' combos simply stay unselected.
    ''' </summary>
    Private Function LoadPartnersAndContracts() As Boolean
        _partnerId = 0
        If _contractId > 0 Then
            Using conn As New SqlConnection(Conf.ServiceConnectionString)
                Try
                    conn.Open()
                    Using cmd1 As SqlCommand = MsSqlExtension.CreateMsSqlCommand(conn, String.Format(My.Resources.SelectPartnerFromContract, _contractId))
                        Using dr As SqlDataReader = cmd1.ExecuteReader
                            If dr.Read Then
                                _partnerId = CInt(dr("Код партнера в договоре"))
                            End If
                            dr.Close()
                        End Using
                    End Using
                Catch
                Finally
                    DbUtils.SafeCloseConnection(conn)
                End Try
            End Using
        End If

        ' Only a failure to load partners makes the form close; a schema without partner returns
        ' True with no contracts loaded.
        _partners = LoadPartners(partnerComboBox)
        If _partners Is Nothing Then
            Return False
        End If
        If _partnerId < 1 Then
            Return True
        End If
        ' Selects by partner code through ValueMember "Cod"; an unknown code leaves the combo
        ' unselected.
        partnerComboBox.SelectedValue = _partnerId

        _contracts = LoadContracts(_partnerId, contractComboBox)
        If _contractId > 0 Then
            contractComboBox.SelectedValue = _contractId
            ' A stored contract that is not in the list, or a list that failed to load, leaves no item selected.
            If contractComboBox.SelectedItem IsNot Nothing Then
                SenderIdLabel.Text = String.Format("Sender ID : {0}", DirectCast(contractComboBox.SelectedItem, MarketExchangeForm.Contract).SenderId)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads all partners into a list and binds it to the given combo; any error returns Nothing
    ''' instead of a partial list, and the connection is closed in every case.
    ''' </summary>
    Private Function LoadPartners(ByVal cbx As ComboBox) As BindingList(Of Partner)
        Dim partners As New BindingList(Of Partner)
        Using conn As New SqlConnection(Conf.ServiceConnectionString)
            Try
                conn.Open()

                Using cmd As SqlCommand = MsSqlExtension.CreateMsSqlCommand(conn, String.Format(My.Resources.SelectPartners))
                    Using dr As SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            partners.Add(New Partner(CInt(dr("Код партнера")), CStr(dr("Наименование партнера"))))
                        End While
                        dr.Close()
                    End Using
                End Using
                cbx.DataSource = partners
                cbx.DisplayMember = "Name"
                cbx.ValueMember = "Cod"
            Catch
                partners = Nothing
            Finally
                DbUtils.SafeCloseConnection(conn)
            End Try
        End Using

        Return partners
    End Function

    ''' <summary>
    ''' The partner code is formatted into the SelectContracts query text; each row also supplies
    ''' the sender id shown in SenderIdLabel. Any error returns Nothing.
    ''' </summary>
    Private Function LoadContracts(ByVal partnerId As Integer, ByVal cbx As ComboBox) As BindingList(Of Contract)
        Dim contracts As New BindingList(Of Contract)
        Using conn As New SqlConnection(Conf.ServiceConnectionString)
            Try
                conn.Open()

                Using cmd As SqlCommand = MsSqlExtension.CreateMsSqlCommand(conn, String.Format(My.Resources.SelectContracts, partnerId))
                    Using dr As SqlDataReader = cmd.ExecuteReader
                        While dr.Read
                            contracts.Add(New Contract(CInt(dr("Код договора")), CStr(dr("Наименование договора")), CStr(dr("Партнерский код нашей фирмы"))))
                        End While
                        dr.Close()
                    End Using
                End Using
                cbx.DataSource = contracts
                cbx.DisplayMember = "Name"
                cbx.ValueMember = "Cod"
            Catch
                contracts = Nothing
            Finally
                DbUtils.SafeCloseConnection(conn)
            End Try
        End Using

        Return contracts
    End Function

#Region " Переходниые комбики выбора документа"

    Private Sub partnerComboBox_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                                                        Handles partnerComboBox.SelectionChangeCommitted
        ' Nothing selected means there is no partner whose contracts could be listed.
        If partnerComboBox.SelectedValue Is Nothing Then
            Return
        End If
        _partnerId = CInt(partnerComboBox.SelectedValue)

        _contracts = LoadContracts(_partnerId, contractComboBox)
        ' With no contracts the selection is cleared and the method returns before the contract
        ' handler, so _contractId and the sender label are left as they were.
        If (_contracts Is Nothing) OrElse (_contracts.Count = 0) Then
            contractComboBox.SelectedIndex = -1
            Return
        End If

        ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so the contract
        ' handler is called directly to take the first contract's id and sender id.
        contractComboBox.SelectedIndex = 0
        contractComboBox_SelectionChangeCommitted(contractComboBox, Nothing)
    End Sub

    Private Sub contractComboBox_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                                                        Handles contractComboBox.SelectionChangeCommitted
        ' No contract selected stores 0, which is saved as the schema's contract.
        If contractComboBox.SelectedValue Is Nothing Then
            _contractId = 0
            SenderIdLabel.Text = "Sender ID : "
        Else
            _contractId = CInt(contractComboBox.SelectedValue)
            SenderIdLabel.Text = String.Format("Sender ID : {0}", DirectCast(contractComboBox.SelectedItem, MarketExchangeForm.Contract).SenderId)
        End If
        DetectChanges()
    End Sub


#End Region

#End Region

    ''' <summary>
    ''' Handles the web service URL and login boxes; Validated runs when focus leaves a box whose
    ''' input passed validation.
    ''' </summary>
    Private Sub emailTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles WebServiceUrlTextBox.Validated, WebServiceLoginTextBox.Validated

        If inControlUpdate Then
            Return
        End If
        DetectChanges()
    End Sub

    Private Sub schemaNameTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles schemaNameTextBox.Validated
        If inControlUpdate Then
            Return
        End If
        DetectChanges()
    End Sub
    Private Sub webServicePasswordTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles WebServicePasswordTextBox.Validated
        ' An unchanged placeholder keeps the stored password; any other text, even an empty one,
        ' is encrypted and becomes the new web service password.
        If WebServicePasswordTextBox.Text = MarketExchangeForm.PasswordString Then
            Return
        End If
        _webServicePassword = Cryptography.CryptUtils.EncryptString(WebServicePasswordTextBox.Text)
        DetectChanges()

    End Sub
    ''' <summary>
    ''' Edit, delete and open-file buttons are enabled only when exactly one row is selected,
    ''' matching the handlers that read SelectedRows(0). Any exception leaves the buttons disabled.
    ''' </summary>
    Private Sub ExportSchedulesDataGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportSchedulesDataGridView.SelectionChanged
        
        lastExportTimeLabel.Text = String.Empty

        editExportScheduleButton.Enabled = False
        deleteExportScheduleButton.Enabled = False
        fileOpenButton.Enabled = False        

        Try

            Dim exportschedule As MarketExchangeSchedule = Nothing
            
            If ExportSchedulesDataGridView.SelectedRows.Count = 0 Then
                Return
            End If
            exportschedule = DirectCast(ExportSchedulesDataGridView.SelectedRows(0).DataBoundItem, MarketExchangeSchedule)
            If (ExportSchedulesDataGridView.SelectedRows.Count = 1) Then
                editExportScheduleButton.Enabled = True
                deleteExportScheduleButton.Enabled = True
                fileOpenButton.Enabled = True
            End If

            lastExportTimeLabel.Text = ""
            ' The first selected schedule's id is shared with the timer; an interval of 1 makes
            ' the next tick come almost at once, and the tick sets it back to 10 seconds.
            _currentScheduleId = exportschedule.Id
            LastExchangeTimeUpdateTimer.Interval = 1

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Same as the export handler, and also enables importing for a date only for a single selected
    ''' import schedule.
    ''' </summary>
    Private Sub ImportSchedulesDataGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImportSchedulesDataGridView.SelectionChanged        
        lastImportTimeLabel.Text = String.Empty
        
        editImportScheduleButton.Enabled = False
        deleteImportScheduleButton.Enabled = False
        importFileOpenButton.Enabled = False
        importForDateCheckBox.Enabled = False

        Try

            Dim importschedule As MarketExchangeSchedule = Nothing

            If ImportSchedulesDataGridView.SelectedRows.Count = 0 Then
                Return
            End If
            importschedule = DirectCast(ImportSchedulesDataGridView.SelectedRows(0).DataBoundItem, MarketExchangeSchedule)
            If (ImportSchedulesDataGridView.SelectedRows.Count = 1) Then
                editImportScheduleButton.Enabled = True
                deleteImportScheduleButton.Enabled = True
                importFileOpenButton.Enabled = True
                importForDateCheckBox.Enabled = True
            End If           
            lastImportTimeLabel.Text = ""
            _currentScheduleId = importschedule.Id
            LastExchangeTimeUpdateTimer.Interval = 1

        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Both grids share _currentScheduleId and the timer, so switching tabs re-runs the visible
    ''' grid's selection handler to refresh its buttons, the schedule id and its last exchange time.
    ''' </summary>
    Private Sub exchangeTabControl_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles exchangeTabControl.SelectedIndexChanged

        If (exchangeTabControl.SelectedTab.Equals(exportTabPage)) Then
            ExportSchedulesDataGridView_SelectionChanged(Nothing, Nothing)
        ElseIf (exchangeTabControl.SelectedTab.Equals(importTabPage)) Then
            ImportSchedulesDataGridView_SelectionChanged(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Edit and delete are shown only for exactly one selected row in the grid that opened the
    ''' menu; add is always shown.
    ''' </summary>
    Private Sub SchedulesContextMenu_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles schedulesContextMenu.Opening
        Dim visible As Boolean = DirectCast(schedulesContextMenu.SourceControl, DataGridView).SelectedRows.Count = 1
        ИзменитьToolStripMenuItem.Visible = visible
        УдалитьToolStripMenuItem.Visible = visible
    End Sub

    ''' <summary>
    ''' The menu is shared by both grids; SourceControl tells which one it was opened on.
    ''' </summary>
    Private Sub ДобавитьToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ДобавитьToolStripMenuItem.Click
        Dim isImport As Boolean = schedulesContextMenu.SourceControl.Equals(ImportSchedulesDataGridView)
        AddSchedule(isImport)
    End Sub

    Private Sub ИзменитьToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ИзменитьToolStripMenuItem.Click
        Dim isImport As Boolean = schedulesContextMenu.SourceControl.Equals(ImportSchedulesDataGridView)
        EditSelectedSchedule(isImport)
    End Sub

    Private Sub УдалитьToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles УдалитьToolStripMenuItem.Click
        Dim isImport As Boolean = schedulesContextMenu.SourceControl.Equals(ImportSchedulesDataGridView)
        DeleteSelectedSchedule(isImport)
    End Sub

    Private Sub addExportScheduleButton_Click(sender As System.Object, e As System.EventArgs) Handles addExportScheduleButton.Click
        AddSchedule(False)
    End Sub

    Private Sub addImportScheduleButton_Click(sender As System.Object, e As System.EventArgs) Handles addImportScheduleButton.Click
        AddSchedule(True)
    End Sub

    Private Sub editExportScheduleButton_Click(sender As System.Object, e As System.EventArgs) Handles editExportScheduleButton.Click
        EditSelectedSchedule(False)
    End Sub

    Private Sub editImportScheduleButton_Click(sender As System.Object, e As System.EventArgs) Handles editImportScheduleButton.Click
        EditSelectedSchedule(True)
    End Sub

    Private Sub deleteExportScheduleButton_Click(sender As System.Object, e As System.EventArgs) Handles deleteExportScheduleButton.Click
        DeleteSelectedSchedule(False)
    End Sub

    Private Sub deleteImportScheduleButton_Click(sender As System.Object, e As System.EventArgs) Handles deleteImportScheduleButton.Click
        DeleteSelectedSchedule(True)
    End Sub

    ''' <summary>
    ''' The dialog gets the reference schema and the schedule kind; the grid is rebound whatever the
    ''' result, and only OK marks the schedules as changed.
    ''' </summary>
    Private Sub AddSchedule(isImport As Boolean)
        Dim dlg As MarketExchangeScheduleForm = New MarketExchangeScheduleForm(_referenceMarketExchangeSchema, isImport)
        HaveScheduleChanged = dlg.ShowDialog() = Windows.Forms.DialogResult.OK
        RequerySchedules(isImport)
        DetectChanges()
    End Sub

    ''' <summary>
    ''' The dialog receives the bound schedule object itself, so the grid is only repainted rather
    ''' than rebound; only OK marks the schedules as changed.
    ''' </summary>
    Private Sub EditSelectedSchedule(isImport As Boolean)
        Dim dlg As MarketExchangeScheduleForm
        Dim schedule As GaldaTix.Utils.MarketExchange.MarketExchangeSchedule
        If isImport Then
            schedule = DirectCast(ImportSchedulesDataGridView.SelectedRows(0).DataBoundItem, GaldaTix.Utils.MarketExchange.MarketExchangeSchedule)
        Else
            schedule = DirectCast(ExportSchedulesDataGridView.SelectedRows(0).DataBoundItem, GaldaTix.Utils.MarketExchange.MarketExchangeSchedule)
        End If
        dlg = New MarketExchangeScheduleForm(schedule)
        HaveScheduleChanged = dlg.ShowDialog() = Windows.Forms.DialogResult.OK
        If isImport Then
            ImportSchedulesDataGridView.Refresh()
        Else
            ExportSchedulesDataGridView.Refresh()
        End If
        DetectChanges()
    End Sub

    Private Sub DeleteSelectedSchedule(isImport As Boolean)
        Dim schedule As GaldaTix.Utils.MarketExchange.MarketExchangeSchedule
        If isImport Then
            schedule = DirectCast(ImportSchedulesDataGridView.SelectedRows(0).DataBoundItem, GaldaTix.Utils.MarketExchange.MarketExchangeSchedule)
        Else
            schedule = DirectCast(ExportSchedulesDataGridView.SelectedRows(0).DataBoundItem, GaldaTix.Utils.MarketExchange.MarketExchangeSchedule)
        End If

        ' The schedule leaves the reference schema's collection only after the user confirms, and
        ' the change is flagged so the title and save button follow.
        If MessageBox.Show(String.Format("Удалить схему {0} '{1}' из расписаний обмена?", IIf(isImport, "импорта", "экспорта"), schedule.LinkedSchemaName), "Расписания", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            _referenceMarketExchangeSchema.RemoveSchedule(schedule)
            RequerySchedules(isImport)
            HaveScheduleChanged = True
            DetectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Reassigns the grid's data source from the reference schema after a schedule was added or
    ''' removed.
    ''' </summary>
    Private Sub RequerySchedules(isImport As Boolean)
        If isImport Then
            ImportSchedulesDataGridView.DataSource = _referenceMarketExchangeSchema.ImportSchedules
        Else
            ExportSchedulesDataGridView.DataSource = _referenceMarketExchangeSchema.ExportSchedules
        End If
    End Sub

    ''' <summary>
    ''' Writes the formatted last exchange time into lastExchange; when no row is found the caller's
    ''' value is left as it was. The connection is opened before the Try, so an open failure goes to
    ''' the caller.
    ''' </summary>
    Private Sub GetLastExecuteTime(ByVal scheduleId As Integer, ByRef lastExchange As String)

        Using cn As SqlConnection = DbUtils.CreateServiceConnection(Conf.ActiveBaseName)
            cn.Open()
            Try
                Using dr As SqlDataReader = MsSqlExtension.ExecuteReaderFmt(cn, GetLastExecuteTimeQuery, scheduleId)
                    
                    If dr.Read Then

                        ' SafeCastDateTime turns the database value into a Date; PrintUtcTime then
                        ' returns an empty string for DateTime.MinValue.
                        Dim lastExecuteTime As Date = ConvertUtils.SafeCastDateTime(dr("Время последнего обмена"))
                        lastExchange = PrintUtcTime(lastExecuteTime)

                    End If

                    dr.Close()
                End Using
            Finally
                DbUtils.SafeCloseConnection(cn)
            End Try

        End Using
    End Sub

    Private Sub ShowInExplorer(thePath As String)
        If Not String.IsNullOrEmpty(thePath) Then
            ' GetAttributes runs before the Try, so an error reading the attributes is not turned
            ' into the message box below.
            Dim isDirectory As Boolean = (System.IO.File.GetAttributes(thePath) And System.IO.FileAttributes.Directory) = System.IO.FileAttributes.Directory
            Try
                If isDirectory Then
                    ' A folder is opened as a window, while a file is passed with /select so
                    ' Explorer opens its folder with the file highlighted; the quotes keep paths
                    ' with spaces whole.
                    Process.Start("explorer.exe", """" & thePath & """")
                Else
                    Process.Start("explorer.exe", "/select,""" & thePath & """")
                End If
            Catch ex As Exception
                MsgBox(String.Format("{0}" & vbCrLf & "{1}", thePath, ex.Message), MsgBoxStyle.Exclamation, "Открытие файла")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Id of the first selected schedule in the grid on the visible tab, set by the grid selection
    ''' handlers and read by the timer.
    ''' </summary>
    Private _currentScheduleId As Integer

    Private Sub LastExchangeTimeUpdateTimer_Tick(sender As System.Object, e As System.EventArgs) Handles LastExchangeTimeUpdateTimer.Tick

        ' On the common tab there is no schedule to show, and the interval is left as it is.
        If exchangeTabControl.SelectedTab.Equals(commonTabPage) Then
            Return
        End If
        
        Dim isImport As Boolean = exchangeTabControl.SelectedTab.Equals(importTabPage)
        Dim lastExchange As String = ""
        ' A failed read leaves the label blank, and the timer keeps running.
        Try
            GetLastExecuteTime(_currentScheduleId, lastExchange)
        Catch
        End Try

        If isImport Then
            lastImportTimeLabel.Text = lastExchange
        Else
            lastExportTimeLabel.Text = lastExchange
        End If

        ' After the quick first tick requested by a selection change, the time is polled every 10
        ' seconds.
        LastExchangeTimeUpdateTimer.Interval = 10000
    End Sub

    Private Sub fileOpenButton_Click(sender As System.Object, e As System.EventArgs) Handles fileOpenButton.Click
        Dim schedule As MarketExchangeSchedule = DirectCast(ExportSchedulesDataGridView.SelectedRows(0).DataBoundItem, MarketExchangeSchedule)

        ' Starts from the template file path and uses the export schema's ExportPath when it is
        ' set; if the chosen path is not an existing file its folder is shown instead, for example
        ' a missing C:\out\a.xml opens C:\out.
        Dim thePath As String = schedule.LinkedSchema.TemplateFilePath
        Dim exportSchema As MarketExportSchema = CType(schedule.LinkedSchema, MarketExportSchema)

        If exportSchema IsNot Nothing And Not String.IsNullOrEmpty(exportSchema.ExportPath) Then
            thePath = exportSchema.ExportPath
        End If

        If Not System.IO.File.Exists(thePath) Then
            thePath = System.IO.Path.GetDirectoryName(thePath)
        End If

        ShowInExplorer(thePath)
    End Sub

    Private Sub importFileOpenButton_Click(sender As System.Object, e As System.EventArgs) Handles importFileOpenButton.Click

        Dim schedule As MarketExchangeSchedule = DirectCast(ImportSchedulesDataGridView.SelectedRows(0).DataBoundItem, MarketExchangeSchedule)

        ' Import schedules always show their template file path.
        Dim thePath As String = schedule.LinkedSchema.TemplateFilePath

        ShowInExplorer(thePath)
    End Sub

    Private Function TryRestartService() As Boolean
        ' Gets a remoting proxy for the service manager over IPC and makes up to three attempts to
        ' restart the exchange service.
        Dim service As IServiceManager = DirectCast(System.Activator.GetObject(GetType(IServiceManager), "ipc://GaldaTix.MarketServices/ServiceManager"), IServiceManager)
        Const tryCount As Integer = 3

        Dim name As String = String.Empty
        Dim errorMessage As String = String.Empty
        For i = 1 To tryCount
            Try
                Dim results() As GaldaTix.MarketService.Remoting.IService = service.GetServices(True)
                For Each s As GaldaTix.MarketService.Remoting.IService In results

                    ' If a service's name cannot be read, the pass ends when the name read is
                    ' "MarketExchangeService"; otherwise the next service is tried.
                    If Not AnalyzeServiceCallResult(s.GetName(name), errorMessage) Then
                        If name = "MarketExchangeService" Then Exit For Else Continue For
                    End If

                    ' Only the service whose name is "MarketExchange" is restarted; every other
                    ' service is skipped.
                    If String.Format("GaldaTix.{0}", name) <> "GaldaTix.MarketExchange" Then
                        Continue For
                    End If



                    Dim running As Boolean
                    If Not AnalyzeServiceCallResult(s.GetRunning(running), errorMessage) Then
                        Exit For
                    End If

                    ' A running service is stopped and given one second before being started
                    ' again; a failed call ends the pass and the next attempt begins.
                    If running Then
                        If Not AnalyzeServiceCallResult(s.Stop(), errorMessage) Then
                            Exit For
                        End If
                        Thread.Sleep(1000)
                    End If

                    If Not AnalyzeServiceCallResult(s.Start(running), errorMessage) Then
                        Exit For
                    End If

                    ' Returns True after the first successful start; exceptions from any attempt
                    ' are swallowed, and the error box is shown only after all three attempts
                    ' failed.
                    Return True
                Next

            Catch ex As Exception

            Finally
            End Try
        Next

        FormExtension.ErrorBox(Me.Owner, "Нет доступа к службе обмена. (Не удалось перезапустить службу)")
        Return False
    End Function

    ''' <summary>
    ''' Success clears errorMessage and returns True; a timeout or an exception fills it with a
    ''' description and returns False. If none of the three cases holds, it returns False, the
    ''' Boolean default, and errorMessage is left unchanged.
    ''' </summary>
    Friend Shared Function AnalyzeServiceCallResult(callResult As IServiceResult, ByRef errorMessage As String) As Boolean
        If callResult.IsSuccess Then
            errorMessage = String.Empty
            Return True
        ElseIf callResult.IsTimeout Then
            errorMessage = "Превышение интервала ожидания ответа от службы"
            Return False
        ElseIf callResult.Exception IsNot Nothing Then
            errorMessage = "Ошибка вызова:" & callResult.Exception.ToString
            Return False
        End If
    End Function

    Private Sub EmailSettingsButton_Click(sender As System.Object, e As System.EventArgs) Handles EmailSettingsButton.Click

        ' Settings from an earlier confirmed dialog take priority; otherwise they are built from
        ' the reference, but only when both addresses are non-empty, since MailAddress throws on
        ' an empty string. Otherwise the dialog gets Nothing.
        Dim current As EmailSettings = _emailSettings
        With _referenceMarketExchangeSchema
            If current Is Nothing AndAlso .EmailAddress <> "" AndAlso .EmailSenderAddress <> "" Then
                current = New EmailSettings(New MailAddress(.EmailAddress), New MailAddress(.EmailSenderAddress), .SmtpServer, .SmtpPort, .SmtpLogin, .SmtpPassword, .SmtpIsSslEnabled)
            End If
        End With
        Dim dlg As New EmailSettingsForm(current)
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The SMTP password is copied into its own field, so HaveSmtpPasswordChanges and
            ' EditMarketExchangeSchema both see the dialog's value.
            _emailSettings = dlg.EditEmailSettings
            _emailSmtpPassword = _emailSettings.SmtpPassword
            EmailTextBox.Text = _emailSettings.EmailAddress.Address
            MsgBox(dlg.EditEmailSettings.EmailAddress.Address)
            DetectChanges()
        End If
    End Sub

    ''' <summary>
    ''' The date picker is shown only while importing for a date is checked.
    ''' </summary>
    Private Sub importForDateCheckBox_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles importForDateCheckBox.CheckedChanged
        importDatePicker.Visible = importForDateCheckBox.Checked
    End Sub

    Private Sub ImportSchedulesDataGridView_CellContentClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ImportSchedulesDataGridView.CellContentClick

    End Sub
End Class
