' A settings dialog for exchanging data with handheld devices: it reads the stored exchange
' settings and the list of program users from the service database, lets the user edit them, and
' writes them back. Edits are checked against the loaded reference copy after every control event
' through DetectChanges, which drives the title marker and the save button. The inControlUpdate
' flag is shared by all handlers and is raised whenever code rather than the user changes
' controls, so those changes cause no change detection or dialogs. After saving, the dialog
' notifies the exchange service through a short-lived service object; the same object is used for
' on-demand import and export.
Imports System.ComponentModel
Imports System.Text
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Db
Imports GaldaTix.Utils.Security
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Remoting.PdaExchange
Imports GaldaTix.Remoting.PdaExchange.Client
Imports GaldaTix.Controls.ScheduleEditor
Imports GaldaTix.Utils.Forms.FormExtension

Public Class PdaExchangeForm

#Region "Fields"
        ''' <summary>
        ''' Starts True so that events raised while the designer code builds the controls are
        ''' ignored. The constructor clears it once InitializeComponent returns.
        ''' </summary>
        Private inControlUpdate As Boolean = True
        ''' <summary>
        ''' The settings as loaded from the database. Every change check compares against it, and
        ''' saving goes through its Update method.
        ''' </summary>
        Private referencePdaExchangeInfo As PdaExchangeInfo
        Private haveChangesValue As Boolean
        Private marketUsers As BindingList(Of MarketUser)
        ''' <summary>
        ''' The encrypted password of the selected user. It is Nothing when no valid user is stored
        ''' and set again each time a password is entered successfully.
        ''' </summary>
        Private userKey As CryptData
        ''' <summary>
        ''' Position in marketUsers of the user whose password was last accepted, or -1. A rejected
        ''' selection falls back to this index.
        ''' </summary>
        Private currentMarketUser As Integer
        ''' <summary>
        ''' Holds whichever of the two server settings (primary or backup) is not shown in the text
        ''' boxes. The text boxes and this field swap contents when the server type combo changes.
        ''' </summary>
        Private mySqlSettings As MySqlInfo
        ''' <summary>
        ''' The password the text box held at the last accepted point. Validating compares against
        ''' it to decide whether the new password must be confirmed.
        ''' </summary>
        Private mySqlPasswordBeforeChange As String
        ''' <summary>
        ''' Set only between InitRemoting and DoneRemoting for a single service call.
        ''' </summary>
        Private pdaExchangeService As PdaExchangeService
#End Region

#Region "Form"
        Public Sub New()
            InitializeComponent()
            inControlUpdate = False
        End Sub
#End Region

#Region "Properties"
        Private Property HaveChanges() As Boolean
            Get
                Return haveChangesValue
            End Get
            Set(ByVal value As Boolean)
                ' Skipping equal values keeps the backing field unchanged when change detection
                ' finds nothing new.
                If value = haveChangesValue Then Return
                haveChangesValue = value
            End Set
        End Property

        Private ReadOnly Property IsPrimaryMySqlEditing() As Boolean
            Get
                ' Index 0 means the text boxes show the primary server, and any other index means
                ' the backup server.
                Return mySqlServerTypeComboBox.SelectedIndex = 0
            End Get
        End Property

        ''' <summary>
        ''' Takes the primary server from the text boxes while it is being edited and from the
        ''' stashed field otherwise. SecondaryMySqlInfo mirrors this, so together they always give
        ''' both servers.
        ''' </summary>
        Private ReadOnly Property PrimaryMySqlInfo() As MySqlInfo
            Get
                If IsPrimaryMySqlEditing Then
                    Return New MySqlInfo(mySqlUrlTextBox.Text, Decimal.ToInt32(mySqlPortNumericUpDown.Value), mySqlBaseNameTextBox.Text, mySqlUserNameTextBox.Text, mySqlUserPasswordTextBox.Text)
                Else
                    Return mySqlSettings
                End If
            End Get
        End Property

        Private ReadOnly Property SecondaryMySqlInfo() As MySqlInfo
            Get
                If IsPrimaryMySqlEditing Then
                    Return mySqlSettings
                Else
                    Return New MySqlInfo(mySqlUrlTextBox.Text, Decimal.ToInt32(mySqlPortNumericUpDown.Value), mySqlBaseNameTextBox.Text, mySqlUserNameTextBox.Text, mySqlUserPasswordTextBox.Text)
                End If
            End Get
        End Property

        Private ReadOnly Property EditPdaExchange() As PdaExchangeInfo
            Get
                ' The selected user's Cod, or 0 when nothing is selected. Example: with the user
                ' of Cod 5 selected, mu is 5.
                Dim mu As Integer = CInt(If(marketUserComboBox.SelectedIndex <> -1, marketUserComboBox.SelectedValue, 0))
                ' Builds a fresh snapshot of everything on the form for comparison and saving. It
                ' is rebuilt on every call, so it always reflects the current controls.
                Return New PdaExchangeInfo(exchangeActiveCheckBox.Checked, PrimaryMySqlInfo, SecondaryMySqlInfo, exportScheduleControl.Schedule, exportRestScheduleControl.Schedule, importScheduleControl.Schedule, mu, userKey, canExportTovarGroupsCheckBox.Checked, canExportReportsCheckBox.Checked, Decimal.ToInt32(depthReportsNumericUpDown.Value), Decimal.ToInt32(depthDeleteOldDocsNumericUpDown.Value))
            End Get
        End Property
#End Region

#Region "Infrastructure"
        Private Sub PdaExchangeForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            ' Checks first whether the database supports this feature at all, and closes the
            ' dialog at once if not.
            If Not PdaExchangeInfo.IsSupported(Conf.ServiceConnectionString) Then
                Me.ErrorBox("Для поддержки 'Обмен с КПК' требуется обновить Маркет!")
                Close()
                Return
            End If
            ' Filling the controls fires their change events. The flag keeps those handlers silent
            ' until the reference state is loaded.
            inControlUpdate = True
            If Not FillPdaExchange() Then
                inControlUpdate = False
                Close()
                Return
            End If
            ' Runs once after filling so the title and buttons start from a consistent state.
            DetectChanges()
            inControlUpdate = False
        End Sub

        Private Function FillPdaExchange() As Boolean
            ' Users must be bound to the combo before the stored user can be mapped to a combo
            ' position below.
            If Not LoadMarketUsers() Then Return False
            Try
                referencePdaExchangeInfo = PdaExchangeInfo.FromDb(Conf.ServiceConnectionString)
            Catch ex As Exception
                Me.ErrorBox("Ошибка чтения настройки 'Обмен с КПК'.", ex)
                Return False
            End Try
            ' Starts on the primary server with the secondary held in mySqlSettings, which matches
            ' the swap logic in the server type handler.
            mySqlServerTypeComboBox.SelectedIndex = 0
            exportNowTypeComboBox.SelectedIndex = 0
            With referencePdaExchangeInfo
                exchangeActiveCheckBox.Checked = .Active
                mySqlUrlTextBox.Text = .PrimaryMySql.Url
                mySqlBaseNameTextBox.Text = .PrimaryMySql.BaseName
                mySqlPortNumericUpDown.Value = .PrimaryMySql.Port
                mySqlUserNameTextBox.Text = .PrimaryMySql.UserName
                mySqlUserPasswordTextBox.Text = .PrimaryMySql.Password
                mySqlSettings = .SecondaryMySql
                exportScheduleControl.Schedule = .ExportSchedule
                exportRestScheduleControl.Schedule = .ExportRestSchedule
                importScheduleControl.Schedule = .ImportSchedule
                canExportTovarGroupsCheckBox.Checked = .CanExportTovarGroups
                canExportReportsCheckBox.Checked = .CanExportReports
                depthReportsNumericUpDown.Value = .DepthReports
                depthDeleteOldDocsNumericUpDown.Value = .DepthDeleteOldDocs
                ' There is no stored flag for deleting old documents. A depth of 0 means the
                ' option is off.
                deleteOldDocsCheckBox.Checked = (depthDeleteOldDocsNumericUpDown.Value <> 0)
                depthDeleteOldDocsNumericUpDown.Enabled = deleteOldDocsCheckBox.Checked
                ' Turns the stored user code into a combo position. A stored user that no longer
                ' exists gives -1, and its key is dropped so a new password has to be entered
                ' before saving.
                currentMarketUser = SafeMarketUser(.IdMarketUser)
                If currentMarketUser <> -1 Then
                    changeMarketUserPasswordButton.Enabled = True
                    userKey = .UserKey
                Else
                    changeMarketUserPasswordButton.Enabled = False
                    userKey = Nothing
                End If
                ' An index of -1 leaves the combo with no selection.
                marketUserComboBox.SelectedIndex = currentMarketUser
                ' Records the loaded password as the baseline, so leaving the password box without
                ' edits asks for no confirmation.
                mySqlPasswordBeforeChange = PrimaryMySqlInfo.Password
            End With
            Return True
        End Function

        Private Function LoadMarketUsers() As Boolean
            Try
                Dim marketUsersTable As New DataTable
                ' Reads all users with a query kept in the project resources. Any database error
                ' is reported and makes the whole dialog close.
                Using adapter As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketUsers, Conf.ServiceConnectionString)
                    adapter.Fill(marketUsersTable)
                End Using
                marketUsers = New BindingList(Of MarketUser)
                For Each row As DataRow In marketUsersTable.Rows
                    marketUsers.Add(New MarketUser(CInt(row("Код пользователя")), CStr(row("Имя пользователя"))))
                Next
            Catch ex As Exception
                Me.ErrorBox("Ошибка получения списка пользователей Маркета", ex)
                Return False
            End Try
            ' The exchange cannot run without a user account, so an empty list also aborts
            ' loading.
            If marketUsers.Count = 0 Then
                Me.ErrorBox("Не существуют пользователи программы Маркет." & vbNewLine & "Создание или изменение настроек Веб магазина не возможно!")
                Return False
            End If
            marketUserComboBox.DisplayMember = "Name"
            marketUserComboBox.ValueMember = "Cod"
            ' DataSource is set after DisplayMember and ValueMember, so SelectedValue returns the
            ' user's Cod.
            marketUserComboBox.DataSource = marketUsers
            Return True
        End Function

        ''' <summary>
        ''' Maps a user code to its index in marketUsers. Codes of 0 or below mean no user. Example:
        ''' for users with Cod 3, 5 and 8, cod 5 returns 1, and cod 9 returns -1.
        ''' </summary>
        Private Function SafeMarketUser(ByVal cod As Integer) As Integer
            If cod <= 0 Then Return -1
            For i As Integer = 0 To marketUsers.Count - 1
                If marketUsers(i).Cod = cod Then Return i
            Next
            Return -1
        End Function

        Private Sub DetectChanges()
            ' The key is compared separately, so re-entering a password counts as a change even
            ' when every other setting is the same.
            HaveChanges = referencePdaExchangeInfo.HaveChanges(EditPdaExchange) OrElse HaveUserKeyChanges()
            UpdateTitle()
            UpdateChangeButton()
            UpdateCheckerButtons()
        End Sub

        Private Sub UpdateTitle()
            Dim builder As New StringBuilder
            builder.Append("Обмен с КПК ")
            ' An asterisk in the title marks unsaved edits.
            If HaveChanges Then builder.Append("*")
            Text = builder.ToString
        End Sub

        Private Sub UpdateChangeButton()
            changeButton.Enabled = HaveChanges
        End Sub

        Private Sub UpdateCheckerButtons()
            ' Checking the connection and creating tables need at least the address, database name
            ' and login. The password may be empty, because the check itself asks about that case.
            createMySqlTablesButton.Enabled = Not String.IsNullOrEmpty(mySqlUrlTextBox.Text) AndAlso Not String.IsNullOrEmpty(mySqlBaseNameTextBox.Text) AndAlso Not String.IsNullOrEmpty(mySqlUserNameTextBox.Text)
            checkMySqlConnectionButton.Enabled = createMySqlTablesButton.Enabled
            ' The report depth matters only while report export is on.
            depthReportsNumericUpDown.Enabled = canExportReportsCheckBox.Checked
        End Sub

        Private Function HaveUserKeyChanges() As Boolean
            Return referencePdaExchangeInfo.UserKey <> userKey
        End Function
#End Region

#Region "Control events"
        Private Sub mySqlServerTypeComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mySqlServerTypeComboBox.SelectedIndexChanged
            If inControlUpdate Then Return
            Dim old As MySqlInfo = mySqlSettings
            ' The type index has already changed, so this picks the settings still in the text
            ' boxes, which belong to the server being left. The stashed server (old) is then
            ' loaded into the boxes, which swaps the two sets.
            mySqlSettings = If(IsPrimaryMySqlEditing, PrimaryMySqlInfo, SecondaryMySqlInfo)
            inControlUpdate = True
            With old
                mySqlUrlTextBox.Text = .Url
                mySqlBaseNameTextBox.Text = .BaseName
                mySqlPortNumericUpDown.Value = .Port
                mySqlUserNameTextBox.Text = .UserName
                mySqlUserPasswordTextBox.Text = .Password
                ' The loaded password becomes the new baseline, so switching servers does not
                ' trigger the confirm dialog.
                mySqlPasswordBeforeChange = .Password
            End With
            inControlUpdate = False
            DetectChanges()
        End Sub

        Private Sub mySqlUrlTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles mySqlUrlTextBox.Validated, _
            mySqlBaseNameTextBox.Validated, mySqlUserNameTextBox.Validated
            If inControlUpdate Then Return
            DetectChanges()
        End Sub

        ''' <summary>
        ''' Runs only after Validating has accepted the text, so the accepted password becomes the
        ''' baseline for the next comparison.
        ''' </summary>
        Private Sub mySqlUserPasswordTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles mySqlUserPasswordTextBox.Validated
            mySqlPasswordBeforeChange = mySqlUserPasswordTextBox.Text
            DetectChanges()
        End Sub

        Private Sub mySqlUserPasswordTextBox_Validating(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs) Handles mySqlUserPasswordTextBox.Validating
            ' While the password is visible, the user can see what was typed, so no confirmation
            ' is asked.
            If inControlUpdate OrElse showPasswordCheckBox.Checked Then Return
            If String.Compare(mySqlPasswordBeforeChange, mySqlUserPasswordTextBox.Text) = 0 Then Return
            Using form As New ConfirmPasswordForm(mySqlUserPasswordTextBox.Text)
                ' Cancelling the confirm dialog cancels validation, which keeps focus in the box.
                ' Undo then rolls back the last edit.
                e.Cancel = (form.ShowDialog(Me) = DialogResult.Cancel)
                If e.Cancel Then mySqlUserPasswordTextBox.Undo()
            End Using
        End Sub

        Private Sub showPasswordCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles showPasswordCheckBox.CheckedChanged
            If showPasswordCheckBox.Checked Then
                ' A null character turns masking off, so the password is shown in plain text.
                mySqlUserPasswordTextBox.PasswordChar = vbNullChar
                mySqlUserPasswordTextBox.UseSystemPasswordChar = False
            Else
                mySqlUserPasswordTextBox.PasswordChar = "*"c
                mySqlUserPasswordTextBox.UseSystemPasswordChar = True
            End If
        End Sub

        Private Sub NumericUpDown_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mySqlPortNumericUpDown.ValueChanged, depthReportsNumericUpDown.ValueChanged, depthDeleteOldDocsNumericUpDown.ValueChanged
            If inControlUpdate Then Return
            ' Setting the depth to 0 unchecks the delete option. That fires
            ' CheckBox_CheckedChanged, which disables the depth box.
            If sender.Equals(depthDeleteOldDocsNumericUpDown) AndAlso depthDeleteOldDocsNumericUpDown.Value = 0 Then deleteOldDocsCheckBox.Checked = False
            DetectChanges()
        End Sub

        Private Sub CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles exchangeActiveCheckBox.CheckedChanged, canExportReportsCheckBox.CheckedChanged, canExportTovarGroupsCheckBox.CheckedChanged, deleteOldDocsCheckBox.CheckedChanged
            If inControlUpdate Then Return
            If sender.Equals(deleteOldDocsCheckBox) Then
                ' Changing the depth here would otherwise run NumericUpDown_ValueChanged and its
                ' checks again.
                inControlUpdate = True
                depthDeleteOldDocsNumericUpDown.Enabled = deleteOldDocsCheckBox.Checked
                ' Turning the option on gives a default depth of 7. Turning it off sets 0, which
                ' is how "off" is stored.
                depthDeleteOldDocsNumericUpDown.Value = If(deleteOldDocsCheckBox.Checked, 7, 0)
                inControlUpdate = False
            End If
            DetectChanges()
        End Sub

        Private Sub exportScheduleControl_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles exportScheduleControl.Validated, importScheduleControl.Validated, exportRestScheduleControl.Validated
            If inControlUpdate Then Return
            DetectChanges()
        End Sub

        Private Sub changeMarketUserPasswordButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeMarketUserPasswordButton.Click
            ' Asks for the selected user's password again. Only a successful entry updates
            ' userKey, so change detection runs only then.
            If EnterUserPassword(CType(marketUserComboBox.SelectedItem, MarketUser).Name) Then DetectChanges()
        End Sub

        Private Function EnterUserPassword(ByVal userName As String) As Boolean
            Using form As New UserPasswordForm(userName)
                If form.ShowDialog(Me) = DialogResult.Cancel Then Return False
                ' The account is taken to be in the same domain as the user running this program.
                Dim domain As String = SystemInformation.UserDomainName
                Try
                    ' Grants the account the right to log on as a service. If the grant fails, the
                    ' password is not kept and False is returned.
                    SecUtils.AddAccountRights(userName, domain, form.Password, Privilege.ServiceLogonName)
                    Me.InfoBox("Учетной записи {0}@{1} было предоставлено право входа в качестве службы.", userName, domain)
                Catch ex As Exception
                    Dim msg As String = String.Format("Не могу предоставить учетной записи {0}@{1} право входа в качестве службы.", userName, domain)
                    Me.ErrorBox(msg, ex)
                    Return False
                End Try
                ' The password is stored only in encrypted form.
                userKey = CryptUtils.EncryptString(form.Password)
            End Using
            Return True
        End Function

        Private Sub checkMySqlConnectionButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles checkMySqlConnectionButton.Click
            Dim aType As String = If(IsPrimaryMySqlEditing, "Основной", "Резервный")
            ' Tests whichever server the text boxes currently show. The connection is made with
            ' these values even if they are not saved.
            Dim mi As MySqlInfo = If(IsPrimaryMySqlEditing, PrimaryMySqlInfo, SecondaryMySqlInfo)
            Dim builder As New StringBuilder
            If String.IsNullOrEmpty(mi.Password) AndAlso Me.AskBoxYesNo("Пароль для соединения с базой MySql пустой!" & vbNewLine & "Продолжить проверку с пустым паролем?") = DialogResult.No Then Return
            builder.Append("Адрес MySql сервера : ").AppendLine(mi.Url)
            builder.Append("Порт MySql сервера  : ").Append(mi.Port)
            ' A port of 0 is sent as is. The message tells the user the standard port 3306 will be
            ' used.
            If mi.Port = 0 Then
                builder.AppendLine(" (будет использован порт по умолчанию 3306)")
            Else
                builder.AppendLine()
            End If
            builder.Append("Имя базы MySql      : ").AppendLine(mi.BaseName)
            builder.Append("Логин базы MySql    : ").AppendLine(mi.UserName)
            builder.Append("Пароль базы MySql   : ").AppendLine(If(showPasswordCheckBox.Checked, mi.Password, "********"))
            ' CheckerForm runs the given checker and shows the result. The settings text built
            ' above is shown as context.
            Using form As New CheckerForm(New MySqlChecker(mi))
                form.BackColor = Me.BackColor
                With form
                    .cancelOrCloseButton.BackColor = SystemColors.Control
                    .cancelOrCloseButton.UseVisualStyleBackColor = True
                    .Text = "Проверка соединения с MySql сервером (" & aType & ")"
                    .SettingsTitle = "Параметры для соединения с MySql сервером (" & aType & "):"
                    .SettingsMessage = builder.ToString
                End With
                form.ShowDialog(Me)
            End Using
        End Sub

        Private Sub marketUserComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles marketUserComboBox.SelectionChangeCommitted
            If inControlUpdate Then Return
            If marketUserComboBox.SelectedIndex <> -1 Then
                Dim mu As MarketUser = marketUsers(marketUserComboBox.SelectedIndex)
                ' Changing to a different user requires that user's password. Re-selecting the
                ' current user asks for nothing.
                If currentMarketUser <> marketUserComboBox.SelectedIndex Then
                    If EnterUserPassword(mu.Name) Then
                        currentMarketUser = marketUserComboBox.SelectedIndex
                    Else
                        inControlUpdate = True
                        ' When password entry fails, the previous user is selected again, with
                        ' events suppressed so this handler does not run again.
                        marketUserComboBox.SelectedIndex = currentMarketUser
                        inControlUpdate = False
                    End If
                End If
            End If
            DetectChanges()
        End Sub

        Private Sub exportNowOrImportNowButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles exportNowButton.Click, importNowButton.Click
            ' Index 1 of the type combo selects export of stock balances only. Any other index
            ' does a full export.
            Dim isRestExport As Boolean = (exportNowTypeComboBox.SelectedIndex = 1)
            Dim isExport As Boolean = exportNowButton.Equals(sender)
            Dim act As String = If(isExport, "экспорт", "импорт")
            ' Only saved and enabled settings are acted on. Otherwise the user is told both
            ' conditions.
            If Not CanDoImportExportNow(act) Then Return
            If Not InitRemoting(True) Then Return
            Dim job As IPdaExchangeJob = Nothing
            Try
                ' Asks the service for the job of the active database. A missing job ends the
                ' action quietly, and Finally still disposes the service object.
                job = pdaExchangeService.GetDatabaseJob(Conf.ActiveBaseName)
                If job Is Nothing Then Return
                If isExport Then
                    job.ForceExport(isRestExport)
                Else
                    job.ForceImport()
                End If
                Me.InfoBox("{0} выполнен.", Utils.Capitalize(act))
            Catch ex As Exception
                Dim msg As String = String.Format("Не удалось выполнить {0} сейчас." & vbNewLine & "Попробуйте перезапустить службу.", act)
                Me.ErrorBox(msg, ex)
            Finally
                job = Nothing
                DoneRemoting()
            End Try
        End Sub

        Private Sub createMySqlTablesButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles createMySqlTablesButton.Click
            ' Table creation replaces all existing tables, so the user must confirm first.
            If Me.AskBoxYesNo("Внимание, все существующие таблицы будут удалены!" & vbNewLine & "Продолжить создание таблиц?") = DialogResult.No Then Return
            Dim mi As MySqlInfo = If(IsPrimaryMySqlEditing, PrimaryMySqlInfo, SecondaryMySqlInfo)
            Dim builder As New StringBuilder
            builder.Append("Адрес MySql сервера : ").AppendLine(mi.Url)
            builder.Append("Порт MySql сервера  : ").Append(mi.Port)
            If mi.Port = 0 Then
                builder.AppendLine(" (будет использован порт по умолчанию 3306)")
            Else
                builder.AppendLine()
            End If
            builder.Append("Имя базы MySql      : ").AppendLine(mi.BaseName)
            builder.Append("Логин базы MySql    : ").AppendLine(mi.UserName)
            builder.Append("Пароль базы MySql   : ").AppendLine(If(showPasswordCheckBox.Checked, mi.Password, "********"))
            ' PdaMySqlTableCreator gets both the service database connection and the target
            ' server's connection string, then runs inside the same CheckerForm used for the
            ' connection check.
            Using form As New CheckerForm(New PdaMySqlTableCreator(Conf.ServiceConnectionString, mi.ToConnectionString))
                form.BackColor = Me.BackColor
                With form
                    .cancelOrCloseButton.BackColor = SystemColors.Control
                    .cancelOrCloseButton.UseVisualStyleBackColor = True
                    .Text = "Создание таблиц на MySql сервере для обмена с КПК"
                    .SettingsTitle = "Параметры для соединения с MySql сервером:"
                    .SettingsMessage = builder.ToString
                    .ResultTitle = "Результат работы:"
                    .EndMessage = String.Empty
                End With
                form.ShowDialog(Me)
            End Using
        End Sub
#End Region

#Region "Actions"
        Private Function CanDoImportExportNow(ByVal action As String) As Boolean
            ' HaveChanges covers unsaved edits, including a new user password. The exchange
            ' checkbox must also be on.
            If HaveChanges OrElse Not exchangeActiveCheckBox.Checked Then
                Me.InfoBox("Для {0}а сейчас необходимо выполнить условия:" & vbNewLine & "1. Изменения должны быть подтверждены" & vbNewLine & "2. Обмен должен быть включен", action)
                Return False
            End If
            Return True
        End Function

        Private Sub SwithToCommonTabPage()
            inControlUpdate = True
            ' The tab switch runs with the flag raised, so any control events it causes are
            ' ignored.
            If Not pdaExchangeTabControl.SelectedTab.Equals(commonTabPage) Then pdaExchangeTabControl.SelectedTab = commonTabPage
            inControlUpdate = False
        End Sub

        Private Shared Sub ShowComboBoxDropDownList(ByVal cbx As ComboBox)
            cbx.Focus()
            ' F4 opens the drop-down of the focused combo box, pointing the user to the missing
            ' selection.
            SendKeys.Send("{F4}")
        End Sub

        Private Sub PressChangeUserPasswordButton()
            SwithToCommonTabPage()
            changeMarketUserPasswordButton.Focus()
            ' Enter on the focused button clicks it, which opens the password dialog straight
            ' away.
            SendKeys.Send("{ENTER}")
        End Sub

        Private Function CheckMarketUser() As Boolean
            ' SelectedValue is the user's Cod, so 0 means no user is chosen.
            If marketUserComboBox.SelectedValue <> 0 Then Return True
            Me.ErrorBox("Не выбран 'Пользователь Маркет' на закладке 'Общие'." & vbNewLine & "Изменение настроек 'Обмена с КПК' не возможно!")
            SwithToCommonTabPage()
            ShowComboBoxDropDownList(marketUserComboBox)
            Return False
        End Function

        Private Function CheckMarketUserPassword() As Boolean
            ' userKey is Nothing when the stored user was missing and no password has been entered
            ' since.
            If userKey IsNot Nothing Then Return True
            Me.ErrorBox("Не введен пароль для 'Пользователь Маркета' на закладке 'Общие'." & vbNewLine & "Изменение настроек 'Обмен с КПК' не возможно!")
            PressChangeUserPasswordButton()
            Return False
        End Function

        Private Sub changeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeButton.Click
            ' Both checks run before the confirmation question, and each leads the user to the
            ' control that needs fixing.
            If Not CheckMarketUser() OrElse Not CheckMarketUserPassword() Then Return
            If Me.AskBoxYesNo("Изменить настройки 'Обмен с КПК'?") = DialogResult.No Then Return
            Try
                ' If saving fails, the dialog stays open with the edits still in place.
                referencePdaExchangeInfo.Update(Conf.ServiceConnectionString, EditPdaExchange)
            Catch ex As Exception
                Me.ErrorBox("Ошибка изменения настроек 'Обмен с КПК'.", ex)
                Return
            End Try
            ' The service is told about the new settings only after they are saved. Without this
            ' step it keeps the old settings until it is restarted.
            RefreshService()
            Close()
        End Sub

        Private Sub cancelEditButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cancelEditButton.Click
            If HaveChanges Then
                Dim msg As String = "Настройки 'Обмен с КПК' изменены." & vbNewLine & "Отменить изменения?"
                If Me.AskBoxYesNo(msg) = DialogResult.No Then Return
            End If
            Close()
        End Sub

        Public Sub RefreshService()
            ' Passing False makes a failed connection silent here, so the save is not reported as
            ' an error.
            If Not InitRemoting(False) Then Return
            Try
                pdaExchangeService.SettingsChanged(Conf.ActiveBaseName)
            Catch ex As Exception
                Me.ErrorBox("Не удалось сообщить службе об изменениях." & vbNewLine & "Попробуйте перезапустить службу.", ex)
            Finally
                DoneRemoting()
            End Try
        End Sub


        Private Function InitRemoting(ByVal showException As Boolean) As Boolean
            Try
                ' A new service object is made for each call and released in DoneRemoting, so no
                ' connection outlives one action.
                pdaExchangeService = New PdaExchangeService
                Return True
            Catch ex As Exception
                If showException Then
                    Me.ErrorBox("Не могу подключиться к службе 'Обмен с КПК'" & vbNewLine & "Попробуйте перезапустить службу.", ex)
                End If
                Return False
            End Try
        End Function

        Private Sub DoneRemoting()
            Try
                ' Errors while releasing the service object are ignored, so cleanup cannot hide
                ' the outcome of the action it follows.
                pdaExchangeService.Dispose()
            Catch
            End Try
        End Sub
#End Region

        Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
            ' Stops the refresh timer so that no Tick runs against a closed form.
            updateLastImportExportTimeTimer.Enabled = False
            MyBase.OnClosed(e)
        End Sub

        Private Function PrintUtcTime(ByVal time As DateTime) As String
            ' Date.MinValue means the action has never run, which shows as an empty label.
            If time = Date.MinValue Then Return String.Empty
            ' The stored time is treated as UTC whatever its Kind, then converted to local time.
            ' Example: a stored 10:00 shows as 13:00 on a machine at UTC+3.
            Dim value As New DateTime(time.Ticks, System.DateTimeKind.Utc)
            Return Formater.ToString(value.ToLocalTime, DateTimeFormat.DateTime, ".")
        End Function

        Private Sub updateLastImportExportTimeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles updateLastImportExportTimeTimer.Tick
            ' The labels are cleared first, so a failed or empty query leaves them blank.
            lastFullExportTimeLabel.Text = String.Empty
            lastRestExportTimeLabel.Text = String.Empty
            lastImportTimeLabel.Text = String.Empty
            Try
                ' Opens a new connection to the active database on every tick and reads a single
                ' row of last-run times.
                Using conn As SqlConnection = DbUtils.CreateServiceConnection(Conf.ActiveBaseName)
                    conn.Open()
                    Try
                        Using rdr As SqlDataReader = conn.ExecuteReader(My.Resources.Pda_LastImportExportTime)
                            If rdr.Read Then
                                Dim lastImportTime As Date = ConvertUtils.SafeCastDateTime(rdr("Время последнего импорта"))
                                Dim lastExportTime As Date = ConvertUtils.SafeCastDateTime(rdr("Время последнего экспорта"))
                                Dim lastExportRestTime As Date = ConvertUtils.SafeCastDateTime(rdr("Время последнего экспорта остатков"))
                                lastFullExportTimeLabel.Text = PrintUtcTime(lastExportTime)
                                lastRestExportTimeLabel.Text = PrintUtcTime(lastExportRestTime)
                                lastImportTimeLabel.Text = PrintUtcTime(lastImportTime)
                            End If
                            rdr.Close()
                        End Using
                    Finally
                        ' Closes the connection in any case, even if reading the row fails.
                        DbUtils.SafeCloseConnection(conn)
                    End Try
                End Using
            Catch ex As Exception
            End Try
        End Sub
    End Class
