' Edits the settings of one web shop record in a Windows Forms dialog. On load it reads an
' existing record by code, or builds a default one with a generated name, and copies its fields
' into the controls. Validated and Validating handlers then normalize and check the edited boxes
' and call DetectChanges. The save button rebuilds a record from the controls, inserts or updates
' it, writes the market user key and SMTP key in separate calls, updates the owner's tree node and
' refreshes the service. The inControlsUpdate flag is raised around programmatic control changes
' so that handlers which check it ignore them. refernceMagazin holds the loaded record, which
' serves as the baseline for the update and for the name uniqueness check.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.MyMessageBox
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Utils.EMail
Imports GaldaTix.Configs

Partial Public Class WebMagazinForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' parentNode is the tree node passed to the menu when the record's node is added or changed
    ''' after a save. codValue is read only when createNewValue is False, to load the existing
    ''' record.
    ''' </summary>
    Public Sub New(ByVal parentNode As TreeNode, ByVal codValue As Integer, ByVal createNewValue As Boolean)
        MyBase.New()

        inControlsUpdate = False
        ' Both keys start empty and are replaced by FillWebMagazin during Load, so the save path
        ' never sees them unset.
        userKey = CryptData.Empty
        smtpKey = CryptData.Empty

        'Этот вызов является обязательным для конструктора форм Windows Forms.

        inControlsUpdate = True

        'Добавьте все инициализирующие действия после вызова InitializeComponent().
        InitializeComponent()
        ' The flag is True while InitializeComponent runs, so any handler that tests it returns
        ' early on the designer's property assignments.
        inControlsUpdate = False

        Me.parentNode = parentNode

        cod = codValue
        createNew = createNewValue

    End Sub

#End Region

    ''' <summary>
    ''' The setter returns early when the value is unchanged and has no other effect. The cancel
    ''' button and UpdateCreateOrChangeButton read this value.
    ''' </summary>
    Private Property HaveChanges() As Boolean
        Get
            Return haveChangesValue
        End Get
        Set(ByVal value As Boolean)
            If (value = haveChangesValue) Then Return
            haveChangesValue = value
        End Set
    End Property

    Friend ReadOnly Property EditWebMagazin() As WebMagazin
        Get
            ' A fresh record is built from the controls on every read. Its argument order must
            ' match the default-record constructor call in FillWebMagazin. An unselected market
            ' user becomes 0 and an unselected guest price becomes Price.DefaultPrice.Cod. The
            ' user key and SMTP key are not part of the record; they are saved by their own calls.
            Return New WebMagazin( _
                webMagazinNameTextBox.Text, _
                String.Empty, _
                exchangeOnCheckBox.Checked, _
                If(marketUserComboBox.SelectedIndex <> -1, marketUserComboBox.SelectedValue, 0), _
                agentAndContractUserCheckBox.Checked, _
                mySqlUrlTextBox.Text, _
                Convert.ToInt32(mySqlPortNumericUpDown.Value), _
                mySqlDbNameTextBox.Text, _
                mySqlLoginTextBox.Text, _
                mySqlPasswordTextBox.Text, _
                filterTovarComboBox.SelectedValue, _
                filterClientComboBox.SelectedValue, _
                importScheduleControl.Schedule, _
                exportScheduleControl.Schedule, _
                workWithAgentsCheckBox.Checked, _
                ftpUrlTextBox.Text, _
                ftpLoginTextBox.Text, _
                ftpPasswordTextBox.Text, _
                Convert.ToInt32(ftpPortNumericUpDown.Value), _
                ftpDirectoryTextBox.Text, _
                localExchangeDirectoryTextBox.Text, _
                filterStoreComboBox.SelectedValue, _
                withoutOrderLimitationCheckBox.Checked, _
                siteUrlTextBox.Text, _
                If(guestPriceComboBox.SelectedIndex <> -1, guestPriceComboBox.SelectedValue, Price.DefaultPrice.Cod), _
                notifyStatusChangedByEmailCheckBox.Checked, _
                smtpServerTextBox.Text, _
                Convert.ToInt32(Me.smtpPortNumericUpDown.Value), _
                Me.emailFromTextBox.Text, _
                Me.splitByStoresRadioButton.Checked, _
                Me.exportStoreCheckBox.Checked, _
                Me.tovarTreeComboBox.SelectedValue, _
                Me.notifyManagerNewClientCheckBox.Checked, _
                Me.emailManagerNewClientTextBox.Text, _
                Me.notifyManagerNewOrderCheckBox.Checked, _
                Me.emailManagerNewOrderTextBox.Text, _
                Me.useEmailManagerFromContractRadioButton.Checked, _
                Me.getOrderNewClientCheckBox.Checked, _
                Me.smtpSslEnabledCheckBox.Checked)
        End Get
    End Property

    Private Sub WebMagazinSettingForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The owner must be the menu form, otherwise the CType cast throws. menuForm is later used
        ' to add the tree node for a new record.
        menuForm = CType(Me.Owner, menu)

        ' The flag stays raised for the whole fill so that value assignments to controls do not
        ' trigger validation or change tracking. A single DetectChanges call afterwards sets the
        ' initial state.
        inControlsUpdate = True
        ' On failure FillWebMagazin may already have closed the form, so only the flag is reset.
        If Not FillWebMagazin() Then
            inControlsUpdate = False
            Return
        End If
        DetectChanges()
        inControlsUpdate = False
    End Sub

    Private Sub TextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _
    mySqlUrlTextBox.Validated, _
    mySqlDbNameTextBox.Validated, _
    ftpUrlTextBox.Validated, _
    ftpLoginTextBox.Validated, _
    ftpDirectoryTextBox.Validated, _
    siteUrlTextBox.Validated, _
    smtpServerTextBox.Validated

        ' Every box in the Handles list reaches DetectChanges at the end, but only the FTP URL,
        ' FTP directory and site URL boxes are rewritten.
        If (inControlsUpdate) Then Return

        If (ftpUrlTextBox.Equals(sender) AndAlso Not String.IsNullOrEmpty(ftpUrlTextBox.Text.Trim())) Then
            Dim ftpUrl As String = ftpUrlTextBox.Text.ToLower().Trim()
            If (ftpUrl.StartsWith("ftp://")) Then
                ftpUrl = ftpUrl.Substring(6)
            End If
            Dim posDirSeporator As Integer = ftpUrl.IndexOf("/")

            Dim ftpDir As String
            If (posDirSeporator = -1) Then
                ftpDir = String.Empty
                ftpUrl = "ftp://" & ftpUrl
            Else
                ftpDir = ftpUrl.Substring(posDirSeporator + 1)
                ftpUrl = "ftp://" & ftpUrl.Substring(0, posDirSeporator)
            End If
            Dim changeDir As Boolean = True
            ' The user is asked only when both the extracted path and the existing directory are
            ' non-empty. When the URL has no path, changeDir stays True and the directory box is
            ' set to an empty string.
            If (Not String.IsNullOrEmpty(ftpDir) AndAlso Not String.IsNullOrEmpty(ftpDirectoryTextBox.Text.Trim())) Then
                Dim msg As String = String.Format("Заменить 'Директорию FTP' на '{0}'?", ftpDir)
                changeDir = (Me.AskBoxYesNo(msg) = System.Windows.Forms.DialogResult.Yes)
            End If
            ' Setting Text from code does not raise Validated for the directory box, so a path
            ' written here keeps its form (no leading slash) until that box is validated itself.
            inControlsUpdate = True
            If (changeDir) Then
                ftpDirectoryTextBox.Text = ftpDir
            End If
            ftpUrlTextBox.Text = ftpUrl
            inControlsUpdate = False
        ElseIf (ftpDirectoryTextBox.Equals(sender)) Then
            ' This forces a leading and a trailing slash. An empty box becomes "/", and
            ' "public_html" becomes "/public_html/".
            Dim dir As String = ftpDirectoryTextBox.Text.Trim()
            Dim changed As Boolean = False
            If (dir.Length = 0) Then
                changed = True
                dir = "/"
            ElseIf (dir.Length = 1 AndAlso dir(0) <> "/"c OrElse dir.Length > 1) Then
                If (dir(0) <> "/"c) Then
                    changed = True
                    dir = "/" & dir
                End If
                If (dir(dir.Length - 1) <> "/"c) Then
                    changed = True
                    dir = dir & "/"
                End If
            End If
            If (changed) Then
                inControlsUpdate = True
                ftpDirectoryTextBox.Text = dir
                inControlsUpdate = False
            End If
        ElseIf (siteUrlTextBox.Equals(sender)) Then
            Dim siteUrl As String = siteUrlTextBox.Text.Trim()
            If Not String.IsNullOrEmpty(siteUrl) AndAlso Not siteUrl.StartsWith("http://", StringComparison.CurrentCultureIgnoreCase) _
                    AndAlso Not siteUrl.StartsWith("https://", StringComparison.CurrentCultureIgnoreCase) Then
                siteUrl = "http://" & siteUrlTextBox.Text.Trim()
            End If
            If Not String.IsNullOrEmpty(siteUrl) AndAlso siteUrl.Chars(siteUrl.Length - 1) = "/"c Then
                siteUrl = siteUrl.Substring(0, siteUrl.Length - 1)
            End If
            ' The comparison ignores case, so the box is rewritten only when the text really
            ' differs and not when only letter case would change.
            If String.Compare(siteUrlTextBox.Text, siteUrl, True) <> 0 Then
                inControlsUpdate = True
                siteUrlTextBox.Text = siteUrl
                inControlsUpdate = False
            End If
        End If

        DetectChanges()
    End Sub

    Private Sub txtWebMagazinName_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles webMagazinNameTextBox.Validated
        If (inControlsUpdate) Then Return

        ' Leading and trailing spaces are trimmed. Because the comparison ignores case, the Text
        ' is written back only when trimming changed it.
        Dim name As String = webMagazinNameTextBox.Text.Trim()
        If String.Compare(name, webMagazinNameTextBox.Text, True) <> 0 Then
            inControlsUpdate = True
            webMagazinNameTextBox.Text = name
            inControlsUpdate = False
        End If

        DetectChanges()
    End Sub

    ''' <summary>
    ''' This runs before Validated. Setting e.Cancel keeps focus in the box. The uniqueness check
    ''' passes refernceMagazin.Cod so that the record's own current name is not treated as taken.
    ''' </summary>
    Private Sub txtWebMagazinName_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles webMagazinNameTextBox.Validating
        If (inControlsUpdate) Then Return

        If (String.IsNullOrEmpty(webMagazinNameTextBox.Text.Trim().ToLower())) Then
            Dim msg As String = "Имя Веб магазина не может быть пустым или состоять из пробелов"
            Me.WarningBox(msg)
            e.Cancel = True
        ElseIf (WebMagazin.Exists(Conf.ServiceConnectionString, webMagazinNameTextBox.Text, refernceMagazin.Cod)) Then
            Me.WarningBox("Веб магазин с таким именем уже существует.")
            ' Undo reverts the last edit of the box, so a duplicate name is replaced by the
            ' previous text while focus stays in the box.
            webMagazinNameTextBox.Undo()
            e.Cancel = True
        End If
    End Sub

    Private Sub PasswordTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles mySqlPasswordTextBox.Validated, ftpPasswordTextBox.Validated
        ' The accepted text becomes the new baseline, so the next Validating asks for confirmation
        ' only when the text differs from it. This handler does not check inControlsUpdate.
        If (sender.Equals(mySqlPasswordTextBox)) Then
            mySqlPasswordBeforeChange = mySqlPasswordTextBox.Text
        Else
            ftpPasswordBeforeChange = ftpPasswordTextBox.Text
        End If
        DetectChanges()
    End Sub

    Private Sub TextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mySqlPasswordTextBox.Validating, ftpPasswordTextBox.Validating
        Dim useMySql As Boolean = sender.Equals(mySqlPasswordTextBox)
        ' Confirmation is skipped when the show-password box is checked (this also covers the FTP
        ' box, although only the MySQL box is unmasked) or when the text equals its baseline under
        ' an ordinal, case-sensitive comparison.
        If (showPasswordCheckBox.Checked OrElse String.Compare(If(useMySql, mySqlPasswordBeforeChange, ftpPasswordBeforeChange), If(useMySql, mySqlPasswordTextBox.Text, ftpPasswordTextBox.Text)) = 0) Then Return

        ' The dialog receives the typed password. If the user cancels it, focus stays in the box
        ' and the last edit is undone.
        Using cpf As New ConfirmPasswordForm(If(useMySql, mySqlPasswordTextBox.Text, ftpPasswordTextBox.Text))
            e.Cancel = (cpf.ShowDialog(Me) = DialogResult.Cancel)
            If (e.Cancel) Then
                If (useMySql) Then
                    mySqlPasswordTextBox.Undo()
                Else
                    ftpPasswordTextBox.Undo()
                End If
            End If
        End Using
    End Sub

    Private Sub emailPasswordTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles emailPasswordTextBox.Validated
        ' The accepted SMTP password is encrypted at once into smtpKey, which is what the save
        ' path stores through UpdateSmtpPassword. The plain text stays only in the box and its
        ' baseline.
        smtpPasswordBeforeChange = emailPasswordTextBox.Text
        smtpKey = CryptUtils.EncryptString(smtpPasswordBeforeChange)
        DetectChanges()
    End Sub

    Private Sub emailPasswordTextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles emailPasswordTextBox.Validating
        ' Unlike the MySQL and FTP boxes, this one opens the confirmation dialog on every
        ' validation, with no baseline comparison and no show-password bypass.
        Using cpf As New ConfirmPasswordForm(Me.emailPasswordTextBox.Text)
            e.Cancel = (cpf.ShowDialog(Me) = DialogResult.Cancel)
            If (e.Cancel) Then
                emailPasswordTextBox.Undo()
            End If
        End Using
    End Sub

    Private Sub mySqlLoginTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles mySqlLoginTextBox.Validated
        If (inControlsUpdate) Then Return
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Only the MySQL password box is unmasked. UseSystemPasswordChar has to be turned off too,
    ''' because it takes precedence over PasswordChar, and Chr(0) means no mask character.
    ''' </summary>
    Private Sub showPasswordCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles showPasswordCheckBox.CheckedChanged
        If (showPasswordCheckBox.Checked) Then
            mySqlPasswordTextBox.PasswordChar = Chr(0)
            mySqlPasswordTextBox.UseSystemPasswordChar = False
        Else
            mySqlPasswordTextBox.PasswordChar = "*"c
            mySqlPasswordTextBox.UseSystemPasswordChar = True
        End If
    End Sub

    Private Sub createOrChangeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles createOrChangeButton.Click

        ' The checks run only when exchange is enabled, in this order, and OrElse stops at the
        ' first one that fails. Each failing check has already moved focus to the control to fix.
        If exchangeOnCheckBox.Checked Then
            If Not CheckMarketUser() OrElse Not CheckMarketUserPassword() OrElse Not CheckFilters() OrElse Not CheckSmtp() Then
                Return
            End If
        End If

        Dim msg As String = If(createNew, _
                                    "Создать новый Веб магазин?", _
                                    "Изменить параметры Веб магазина?")

        Dim dialog As DialogResult = Me.AskBoxYesNo(msg)
        If (dialog = DialogResult.No) Then Return

        ' Both failure paths return before RefreshService, so it only runs after a successful save
        ' and receives the code of the saved record.
        Dim codMagazin As Integer = -1
        If (createNew) Then
            Dim newWebMagazin As WebMagazin
            Try
                newWebMagazin = EditWebMagazin
                ' The row is inserted first; the user key and SMTP key are then written by
                ' separate calls keyed on the record's Cod.
                newWebMagazin.Insert(Conf.ServiceConnectionString)

                WebMagazin.UpdateUserKey(Conf.ServiceConnectionString, newWebMagazin.Cod, userKey)
                WebMagazin.UpdateSmtpPassword(Conf.ServiceConnectionString, newWebMagazin.Cod, smtpKey)

                codMagazin = newWebMagazin.Cod
                ' The saved shop is now the form's reference, so its name no longer counts as taken
                ' when the closing form validates the name box.
                refernceMagazin = newWebMagazin
                ' The new node is added through menuForm, the owner captured on load, while the
                ' update path goes through MarketManager.menu.
                menuForm.AddTreeNodeWebMagazin(parentNode, newWebMagazin.Cod, newWebMagazin.Name, newWebMagazin.Active)
            Catch exc As Exception
                Me.ErrorBox("Ошибка создания нового Веб магазина.", exc)
                Return
            End Try
        Else
            Dim updWebMagazin As WebMagazin
            Try
                updWebMagazin = EditWebMagazin
                ' refernceMagazin is passed as the loaded original next to the edited record built
                ' from the controls.
                updWebMagazin.Update(Conf.ServiceConnectionString, refernceMagazin)
                codMagazin = updWebMagazin.Cod

                WebMagazin.UpdateUserKey(Conf.ServiceConnectionString, updWebMagazin.Cod, userKey)
                WebMagazin.UpdateSmtpPassword(Conf.ServiceConnectionString, updWebMagazin.Cod, smtpKey)

                MarketManager.menu.ChangeTreeNodeWebMagazin(parentNode, updWebMagazin.Cod, updWebMagazin.Name, updWebMagazin.Active)
            Catch exc As Exception
                Me.ErrorBox("Ошибка изменения параметров Веб магазина.", exc)
                Return
            End Try

        End If
        RefreshService(codMagazin)
        Me.Close()
    End Sub

    Private Sub cancelCreateOrChangeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelCreateOrChangeButton.Click
        ' The user is asked only when changes were detected. Answering No keeps the dialog open.
        If (haveChanges) Then
            Dim msg As String = "Настройки Веб магазина изменены." & ControlChars.CrLf & (If(createNew, "Отменить создание?", "Отменить изменения?"))
            If (Me.AskBoxYesNo(msg) = DialogResult.No) Then Return
        End If
        Me.Close()
    End Sub

    Private Sub NumericUpDown_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
    mySqlPortNumericUpDown.ValueChanged, _
    ftpPortNumericUpDown.ValueChanged, _
    smtpPortNumericUpDown.ValueChanged

        If (inControlsUpdate) Then Return

        DetectChanges()
    End Sub

    Private Sub changeFilterTovarButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles changeFilterTovarButton.Click
        ' The connection goes to the SQL Server on this machine with Windows authentication and
        ' the active database. With pooling off, Close ends the physical session instead of
        ' returning it to a pool.
        Dim sqlConnStrBld As SqlConnectionStringBuilder = New SqlConnectionStringBuilder()
        sqlConnStrBld.DataSource = Environment.MachineName
        sqlConnStrBld.InitialCatalog = Conf.ActiveBaseName
        sqlConnStrBld.IntegratedSecurity = True
        sqlConnStrBld.Pooling = False

        Dim connection As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(sqlConnStrBld.ConnectionString)
        Try
            connection.Open()
            Dim spid As Integer
            Try
                ' When ConnectionSpid throws, the value passed to the filter dialog is taken as
                ' twice the form's window handle.
                spid = connection.ConnectionSpid()
            Catch
                spid = CInt(Me.Handle) * 2
            End Try
            Using ff As Market_lib.Работа_с_фильтром = New Market_lib.Работа_с_фильтром(Me, connection, spid)
                ' FilterTovar sets the kind of filter the dialog edits, and the combo's current
                ' value is its starting filter code.
                ff.myfilter.Наименование_формы = FilterTovar
                ff.CodFilter = filterTovarComboBox.SelectedValue
                ff.ShowDialog(Me)
                ' The code chosen in the dialog is stored, the product filter list is reloaded
                ' from it, and change tracking reruns. An exception anywhere in the block ends the
                ' action without a message, and the connection is closed in Finally.
                codFilterTovar = ff.CodFilter
                LoadTovarFilter()
                DetectChanges()
            End Using
        Catch ex As Exception

        Finally
            Try
                connection.Close()
                connection.Dispose()
            Catch subExc As Exception
            End Try
        End Try
    End Sub

    Private Sub changeFilterClientButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles changeFilterClientButton.Click
        Dim sqlConnStrBld As SqlConnectionStringBuilder = New SqlConnectionStringBuilder()
        sqlConnStrBld.DataSource = Environment.MachineName
        sqlConnStrBld.InitialCatalog = Conf.ActiveBaseName
        sqlConnStrBld.IntegratedSecurity = True
        sqlConnStrBld.Pooling = False

        Dim connection As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(sqlConnStrBld.ConnectionString)
        Try
            connection.Open()
            Dim spid As Integer
            Try
                spid = connection.ConnectionSpid()
            Catch
                spid = CInt(Me.Handle) * 2
            End Try
            Using ff As Market_lib.Работа_с_фильтром = New Market_lib.Работа_с_фильтром(Me, connection, spid)
                ' This is the same flow as the product filter, but for the client filter kind, the
                ' client combo, codFilterClient and LoadClientFilter.
                ff.myfilter.Наименование_формы = FilterClient
                ff.CodFilter = filterClientComboBox.SelectedValue
                ff.ShowDialog(Me)
                codFilterClient = ff.CodFilter
                LoadClientFilter()
                DetectChanges()
            End Using
        Catch ex As Exception

        Finally
            Try
                connection.Close()
                connection.Dispose()
            Catch subExc As Exception
            End Try
        End Try
    End Sub

    'locals
    Private Function CheckMarketUser() As Boolean
        ' A value of 0 means no user, which matches the 0 that EditWebMagazin uses for an empty
        ' selection. On failure the data exchange tab is shown and the list is dropped down.
        If marketUserComboBox.SelectedValue <> 0 Then Return True

        Dim msg As String = String.Format("Не выбран 'Пользователь Маркет' на закладке 'Обмен данными'." & ControlChars.CrLf & "{0} настроек для Веб магазина не возможно!", If(createNew, "Создание", "Изменение"))
        Me.ErrorBox(msg)
        SwithToDataExchangeTabPage()
        ShowComboBoxDropDownList(marketUserComboBox)
        Return False
    End Function

    Private Function CheckMarketUserPassword() As Boolean
        ' The key counts as missing when it is Nothing or empty. A market user loaded without a
        ' valid index gets an empty key in FillWebMagazin, so this check fails until a password is
        ' set.
        If userKey Is Nothing OrElse userKey.IsEmpty Then
            Dim msg As String = String.Format("Не введен пароль для 'Пользователь Маркет' на закладке 'Обмен данными'." & ControlChars.CrLf & "{0} настроек для Веб магазина не возможно!", If(createNew, "Создание", "Изменение"))
            Me.ErrorBox(msg)
            PressChangeUserPasswordButton()
            Return False
        End If
        Return True
    End Function

    Private Sub PressChangeUserPasswordButton()
        SwithToDataExchangeTabPage()
        changeUserPasswordButton.Focus()
        ' The button is focused first, so that the queued Enter key clicks it once the message
        ' loop processes it and opens the password dialog.
        SendKeys.Send("{ENTER}")
    End Sub

    Private Shared Sub ShowComboBoxDropDownList(ByVal cbx As ComboBox)
        cbx.Focus()
        ' F4 opens the drop-down list of the focused ComboBox.
        SendKeys.Send("{F4}")
    End Sub

    Private Sub SwithToDataExchangeTabPage()
        ' The flag is raised so that handlers which check it ignore the programmatic tab change.
        ' importTabPage is the page these checks treat as the data exchange tab.
        inControlsUpdate = True
        If webMagazinTabControl.SelectedTab.Equals(importTabPage) Then
            inControlsUpdate = False
            Return
        End If
        webMagazinTabControl.SelectedTab = importTabPage
        inControlsUpdate = False
    End Sub
    Private Sub SwitchToNoticeTabPage(ByVal controlToFocus As Control)
        inControlsUpdate = True
        If Not webMagazinTabControl.SelectedTab.Equals(noticeTabPage) Then
            webMagazinTabControl.SelectedTab = noticeTabPage
        End If
        If Not controlToFocus Is Nothing Then
            controlToFocus.Focus()
        End If
        inControlsUpdate = False
    End Sub

    Private Function CheckFilters() As Boolean
        Dim thereIsFilterTovar As Boolean = (filterTovarComboBox.SelectedValue <> 0)
        Dim thereIsFilterClient As Boolean = (filterClientComboBox.SelectedValue <> 0)

        ' If either filter is missing, the user is asked. No accepts saving without filters. Yes
        ' opens the first missing filter's drop-down and aborts the save.
        If (thereIsFilterTovar AndAlso thereIsFilterClient) Then Return True
        If Me.AskBoxYesNo("Не настроены фильтр(ы) на закладке 'Экспорт в Веб магазин'," & ControlChars.CrLf & "возможно будут выгружены в Веб магазин ненужные товары и партнеры." & ControlChars.CrLf & "Настроить фильтры сейчас?") = DialogResult.No Then Return True

        If Not thereIsFilterTovar Then
            SwithToDataExchangeTabPage()
            ShowComboBoxDropDownList(filterTovarComboBox)
            Return False
        ElseIf Not thereIsFilterClient Then
            SwithToDataExchangeTabPage()
            ShowComboBoxDropDownList(filterClientComboBox)
            Return False
        Else
            Return True
        End If
    End Function

    Private Function CheckSmtp() As Boolean
        ' A missing server or a missing or invalid sender address aborts the save only if the user
        ' chooses to configure it now. Answering No continues with the remaining checks.
        If String.IsNullOrEmpty(smtpServerTextBox.Text) OrElse String.IsNullOrEmpty(emailFromTextBox.Text) OrElse Not IsValidEmail(emailFromTextBox.Text, True) Then
            If Me.AskBoxYesNo("Не настроены параметры для отправки уведомления по email." & ControlChars.CrLf & " Настроить сейчас?") = DialogResult.Yes Then
                SwitchToNoticeTabPage(Me.smtpServerTextBox)
                Return False
            End If
        End If

        ' When no notification option is enabled, the manager address lists are not checked.
        If Not notifyStatusChangedByEmailCheckBox.Checked AndAlso _
          Not notifyManagerNewClientCheckBox.Checked AndAlso _
          Not notifyManagerNewOrderCheckBox.Checked Then
            Return True
        End If

        If notifyManagerNewClientCheckBox.Checked AndAlso _
           Not IsValidEmails(emailManagerNewClientTextBox.Text) Then
            Me.ErrorBox("Поле E-mail менеджера для уведомления о регистрации нового партнера, содержит не правильный E-mail")
            SwitchToNoticeTabPage(emailManagerNewClientTextBox)
            Return False
        End If

        ' The new-order list is checked only when the explicit manager address option is selected;
        ' the contract-manager option skips this check.
        If notifyManagerNewOrderCheckBox.Checked AndAlso _
           Me.useEmailManagerRadioButton.Checked AndAlso _
           Not IsValidEmails(emailManagerNewOrderTextBox.Text) Then
            Me.ErrorBox("Поле E-mail менеджера для уведомления о новом заказе партнера, содержит не правильный E-mail")
            SwitchToNoticeTabPage(emailManagerNewOrderTextBox)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' This returns the first "Веб магазин N", counting N from 1, that Exists does not find, with
    ''' one database query per candidate. For example, if names 1 and 2 exist, N is 3.
    ''' </summary>
    Private Shared Function NewWebMagazinName() As String
        Dim result As String = String.Empty
        For i As Integer = 1 To Integer.MaxValue
            result = "Веб магазин " & i
            If WebMagazin.Exists(Conf.ServiceConnectionString, result, 0) Then Continue For
            Return result
        Next
        Return result
    End Function

    Private Function FillWebMagazin() As Boolean
        ' Users and prices must be loaded first, because SafeMarketUser and SafeMarketPrice below
        ' map stored codes to indexes in those lists.
        If Not LoadMarketUsers() OrElse _
           Not LoadMarketPrices() Then Return False

        Me.tovarTreeComboBox.ValueMember = "Id"
        Me.tovarTreeComboBox.DisplayMember = "Name"
        Me.tovarTreeComboBox.DataSource = TovarTree.DefaultValues

        If (createNew) Then
            ' This default record mirrors the argument order of EditWebMagazin and carries the
            ' generated name, the default ports and schedules, and "/public_html" as the FTP
            ' directory.
            refernceMagazin = New WebMagazin( _
                NewWebMagazinName(), _
                String.Empty, _
                False, _
                0, _
                False, _
                String.Empty, _
                DefaultMySqlPort, _
                String.Empty, _
                String.Empty, _
                String.Empty, _
                0, _
                0, _
                DefaultImportSchedule, _
                DefaultExportSchedule, _
                False, _
                String.Empty, _
                String.Empty, _
                String.Empty, _
                DefaultFtpPort, _
                "/public_html", _
                String.Empty, _
                0, _
                True, _
                String.Empty, _
                2, _
                False, _
                String.Empty, _
                DefaultSmtpPort, _
                String.Empty, _
                False, _
                False, _
                0, _
                False, _
                String.Empty, _
                False, _
                String.Empty, _
                False, _
                False, _
                False)
        Else
            Try
                ' If loading fails, the form is closed and False is returned, which makes Load
                ' stop before change tracking.
                refernceMagazin = WebMagazin.SelectByCode(Conf.ServiceConnectionString, cod)
            Catch exc As Exception
                Me.ErrorBox("Ошибка получения информации о Веб магазине", exc)
                Me.Close()
                Return False
            End Try
        End If

        With refernceMagazin
            webMagazinIdTextBox.Text = .Cod.ToString()
            webMagazinNameTextBox.Text = .Name
            exchangeOnCheckBox.Checked = .Active

            agentAndContractUserCheckBox.Checked = .AgenOrDogovorUser

            mySqlUrlTextBox.Text = .MySqlUrl
            mySqlPortNumericUpDown.Value = .MySqlPort
            mySqlDbNameTextBox.Text = .MySqlDbName
            mySqlLoginTextBox.Text = .MySqlLogin
            mySqlPasswordTextBox.Text = .MySqlPassword

            ' The filter codes are kept in fields rather than set on the combos. LoadFilters at
            ' the end of this method runs after every other control has been filled.
            codFilterTovar = .CodFilterTovar
            codFilterClient = .CodFilterClient
            codFilterStore = .CodFilterStore

            importScheduleControl.Schedule = .ImportSchedule
            exportScheduleControl.Schedule = .ExportSchedule

            workWithAgentsCheckBox.Checked = .WorkWithAgents

            ftpUrlTextBox.Text = .FtpUrl
            ftpLoginTextBox.Text = .FtpLogin
            ftpPasswordTextBox.Text = .FtpPassword
            ftpPortNumericUpDown.Value = .FtpPort
            ftpDirectoryTextBox.Text = .FtpDirectory

            localExchangeDirectoryTextBox.Text = .LocalDirectory

            withoutOrderLimitationCheckBox.Checked = .WithoutOrderLimitation
            siteUrlTextBox.Text = .SiteUrl

            ' SafeMarketUser yields a list index, or -1 when the code is not found. With -1 the
            ' selection is cleared, the password button is disabled and the key is emptied.
            currentMarketUser = SafeMarketUser(.CodMarketUser)
            If (currentMarketUser <> -1) Then
                changeUserPasswordButton.Enabled = True
                userKey = .UserKey
            Else
                changeUserPasswordButton.Enabled = False
                userKey = CryptData.Empty
            End If
            marketUserComboBox.SelectedIndex = currentMarketUser

            ' Seeding the baselines with the loaded passwords means that leaving those boxes
            ' unchanged does not open the confirmation dialog.
            mySqlPasswordBeforeChange = .MySqlPassword
            ftpPasswordBeforeChange = .FtpPassword
            guestPriceComboBox.SelectedIndex = SafeMarketPrice(.GuestPrice)
            notifyStatusChangedByEmailCheckBox.Checked = .NotifyStatusChangedByEmail
            smtpServerTextBox.Text = .SmtpServer
            smtpPortNumericUpDown.Value = .SmtpPort
            emailFromTextBox.Text = .SmtpFrom

            smtpKey = .SmtpKey
            ' The stored SMTP key is decrypted only when it is non-empty. The plain text becomes
            ' both the box text and its baseline.
            smtpPasswordBeforeChange = If(smtpKey.IsEmpty, String.Empty, CryptUtils.DecryptString(smtpKey))
            Me.emailPasswordTextBox.Text = smtpPasswordBeforeChange

            splitByStoresRadioButton.Checked = .SplitByStores
            exportStoreCheckBox.Checked = .NoExportStore
            tovarTreeComboBox.SelectedValue = .ForTovarTreeUse

            notifyManagerNewClientCheckBox.Checked = .NotifyManagerNewClient
            notifyManagerNewOrderCheckBox.Checked = .NotifyManagerNewOrder
            useEmailManagerFromContractRadioButton.Checked = .UseEmailManagerClientContractNewOrder
            ' Both radio buttons are set explicitly so that exactly one matches the loaded flag,
            ' whatever state the designer left them in.
            useEmailManagerRadioButton.Checked = Not .UseEmailManagerClientContractNewOrder
            emailManagerNewClientTextBox.Text = .EmailManagerNewClient
            emailManagerNewOrderTextBox.Text = .EmailManagerNewOrder

            getOrderNewClientCheckBox.Checked = .GetOrderNewClient
            smtpSslEnabledCheckBox.Checked = .IsSslEnabled

            ' This runs after the market user selection above has been applied.
            SetMarketUserDefaultStore()

        End With

        If Not LoadFilters() Then Return False

        Return True
    End Function

    Private Sub UpdateCreateOrChangeButton()
        createOrChangeButton.Text = If(createNew, "Создать", "Изменить")
        ' A new record can always be saved; an existing one can be saved only after a change is
        ' detected.
        createOrChangeButton.Enabled = haveChanges OrElse createNew
    End Sub

End Class
