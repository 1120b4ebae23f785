' Keeps the web shop settings form's controls in step with the settings being edited. Each edit
' handler calls DetectChanges unless inControlsUpdate is set. DetectChanges compares the edits
' with the reference record and the stored key strings, then refreshes the title and the enabled
' state of buttons and dependent controls. Price, user and filter lists are read from the service
' database into BindingLists bound to combo boxes, and each loader returns False after showing an
' error so the caller can stop. Choosing another user requires that account's password, which is
' granted the service logon right and kept encrypted in userKey; RefreshService then tells the
' sync service about saved changes.
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.Text
Imports Microsoft.VisualBasic.CompilerServices
Imports GaldaTix.Configs
Imports GaldaTix.Remoting
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Utils.Db
Imports GaldaTix.Utils.Excel
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.Net
Imports GaldaTix.Utils.Security
Imports GaldaTix.Utils.Service

Partial Public Class WebMagazinForm
    Inherits Form

    ''' <summary>
    ''' A check button is enabled only when every field it needs is non-empty. Text made only of
    ''' spaces counts as filled here, unlike the trimmed site URL. The MySQL check needs URL,
    ''' database name and login; the FTP check needs URL and directory.
    ''' </summary>
    Private Sub UpdateCheckerButtons()
        checkMySqlButton.Enabled = Not String.IsNullOrEmpty(mySqlUrlTextBox.Text) AndAlso _
                                    Not String.IsNullOrEmpty(mySqlDbNameTextBox.Text) AndAlso _
                                    Not String.IsNullOrEmpty(mySqlLoginTextBox.Text)

        checkFtpButton.Enabled = Not String.IsNullOrEmpty(ftpUrlTextBox.Text) AndAlso _
                                 Not String.IsNullOrEmpty(ftpDirectoryTextBox.Text)
    End Sub

    Private Sub UpdateSetupSiteButton()
        ' Trim makes a URL of only spaces count as empty, so the button stays disabled for it.
        setupSiteButton.Enabled = Not String.IsNullOrEmpty(siteUrlTextBox.Text.Trim())
    End Sub

    ''' <summary>
    ''' Each email control follows its checkbox. The new-order address box is editable only when
    ''' new-order notification is on and the manager-address radio button is chosen. The new-client
    ''' address box follows its own checkbox alone.
    ''' </summary>
    Private Sub UpdateSmtpControls()

        useEmailManagerRadioButton.Enabled = notifyManagerNewOrderCheckBox.Checked
        emailManagerNewOrderTextBox.Enabled = notifyManagerNewOrderCheckBox.Checked AndAlso useEmailManagerRadioButton.Checked
        useEmailManagerRadioButton.Enabled = notifyManagerNewOrderCheckBox.Checked
        useEmailManagerFromContractRadioButton.Enabled = notifyManagerNewOrderCheckBox.Checked
        emailManagerNewClientTextBox.Enabled = notifyManagerNewClientCheckBox.Checked

    End Sub

    ''' <summary>
    ''' While exportStoreCheckBox is checked, the store filter, its change button and the
    ''' summing/splitting choice are all disabled; unchecking enables them again.
    ''' </summary>
    Private Sub UpdateStoreControls()
        filterStoreComboBox.Enabled = Not exportStoreCheckBox.Checked
        changeFilterStoreButton.Enabled = Not exportStoreCheckBox.Checked
        summAllStoreRadioButton.Enabled = Not exportStoreCheckBox.Checked
        splitByStoresRadioButton.Enabled = Not exportStoreCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Builds the caption from the name box. For example, name "Shop" on an existing record with
    ''' unsaved edits gives "Веб магазин - Shop*". A new record never gets the asterisk and gets " -
    ''' Новый" instead.
    ''' </summary>
    Private Sub UpdateTitle()
        Dim title As New StringBuilder
        title.Append("Веб магазин")

        title.Append(" - ")
        title.Append(webMagazinNameTextBox.Text)

        If haveChanges And (Not createNew) Then
            title.Append("*")
        End If

        If createNew Then
            title.Append(" - Новый")
        End If

        Me.Text = title.ToString
    End Sub

    ''' <summary>
    ''' Returns the list index of the user whose Cod matches, or -1 when cod is zero or negative or
    ''' no user matches. The index, not the code, is what currentMarketUser and
    ''' marketUserComboBox.SelectedIndex hold.
    ''' </summary>
    Private Function SafeMarketUser(ByVal cod As Integer) As Integer
        If cod <= 0 Then Return -1
        Dim cnt As Integer = marketUsers.Count - 1
        For i As Integer = 0 To cnt
            If marketUsers(i).Cod = cod Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Unlike the user lookup, a zero or negative code falls back to Price.DefaultPrice.Cod, so an
    ''' unset price resolves to the default price's index. -1 is still returned when that code is
    ''' not in the list.
    ''' </summary>
    Private Function SafeMarketPrice(ByVal cod As Integer) As Integer
        If cod <= 0 Then cod = Price.DefaultPrice.Cod

        Dim cnt As Integer = marketPrices.Count - 1
        For i As Integer = 0 To cnt
            If marketPrices(i).Cod = cod Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Reads this shop's prices into a fresh marketPrices list and binds it to guestPriceComboBox.
    ''' Returns False, after an error box, both when the query throws and when it yields no rows.
    ''' Callers must treat False as a reason to stop opening the form.
    ''' </summary>
    Private Function LoadMarketPrices() As Boolean
        Try
            Dim dt As New DataTable
            ' The shop's cod is inserted directly into the text of the exec command rather than
            ' passed as a parameter.
            Dim spr As String = String.Format("exec wm_Прайсы {0}", cod)

            Using da As New SqlClient.SqlDataAdapter(spr, Conf.ServiceConnectionString)
                da.Fill(dt)
            End Using

            ' A new list is built on each call and replaces the combo's previous data source.
            marketPrices = New BindingList(Of Price)

            For Each row As DataRow In dt.Rows
                marketPrices.Add(New Price(CType(row("Код_прайса"), Integer), CType(row("Наименование_прайса"), String)))
            Next
        Catch ex As Exception
            Me.ErrorBox("Ошибка получения списка прайсов Маркета", ex)
            Return False
        End Try

        ' An empty list is reported separately from a query failure; no price list is bound in
        ' that case.
        If marketPrices.Count = 0 Then
            Me.ErrorBox("Не найдено ни одного прайса в базе Маркет." + System.Environment.NewLine + "Создание или изменение настроек Веб магазина невозможно!")
            Return False
        Else
            guestPriceComboBox.DisplayMember = "Name"
            guestPriceComboBox.ValueMember = "Cod"
            guestPriceComboBox.DataSource = marketPrices
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same pattern as LoadMarketPrices: users come from a query held in the resources, and an
    ''' empty result or a query error both return False.
    ''' </summary>
    Private Function LoadMarketUsers() As Boolean
        Try
            Dim dt As New DataTable

            Using da As New SqlClient.SqlDataAdapter(My.Resources.WebMagazin_SelectMarketUsers, Conf.ServiceConnectionString)
                da.Fill(dt)
            End Using

            marketUsers = New BindingList(Of MarketUser)

            For Each row As DataRow In dt.Rows
                marketUsers.Add(New MarketUser(CType(row("Код пользователя"), Integer), CType(row("Имя пользователя"), String)))
            Next
        Catch ex As Exception
            Me.ErrorBox("Ошибка получения списка пользователей Маркета", ex)
            Return False
        End Try

        If marketUsers.Count = 0 Then
            Me.ErrorBox("Не существуют пользователи программы Маркет." + System.Environment.NewLine + "Создание или изменение настроек Веб магазина не возможно!")
            Return False
        Else
            marketUserComboBox.DisplayMember = "Name"
            marketUserComboBox.ValueMember = "Cod"
            marketUserComboBox.DataSource = marketUsers
            Return True
        End If

    End Function

    ''' <summary>
    ''' Loads goods, client and store filters in that order and stops at the first failure. A failed
    ''' goods filter therefore leaves the client and store combos unbound.
    ''' </summary>
    Private Function LoadFilters() As Boolean
        If Not LoadTovarFilter() Then Return False
        If Not LoadClientFilter() Then Return False
        Return LoadStoreFilter()
    End Function

    Private Function LoadTovarFilter() As Boolean
        ' LoadFilter returns Nothing on failure, and that is the only failure signal the three
        ' loaders check.
        savedFilterTovar = LoadFilter(FilterTovar, filterTovarComboBox)
        If savedFilterTovar Is Nothing Then Return False
        ' Restores the saved filter code as the combo's selection once the list is bound.
        filterTovarComboBox.SelectedValue = codFilterTovar
        Return True
    End Function

    Private Function LoadClientFilter() As Boolean
        savedFilterClient = LoadFilter(FilterClient, filterClientComboBox)

        If savedFilterClient Is Nothing Then Return False
        filterClientComboBox.SelectedValue = codFilterClient
        Return True
    End Function

    Private Function LoadStoreFilter() As Boolean
        savedFilterStore = LoadFilter(FilterStore, filterStoreComboBox)

        If savedFilterStore Is Nothing Then Return False
        filterStoreComboBox.SelectedValue = codFilterStore
        Return True
    End Function

    ''' <summary>
    ''' Builds a list that always starts with Filter.DefaultFilter, followed by one entry per row
    ''' for the given form name. The list is bound to cbx and returned. Any exception makes the
    ''' result Nothing, which the callers treat as failure.
    ''' </summary>
    Private Function LoadFilter(ByVal formName As String, ByVal cbx As ComboBox) As BindingList(Of Filter)
        Dim filters As New BindingList(Of Filter)

        Using con As New SqlClient.SqlConnection(Conf.ServiceConnectionString)
            Try
                con.Open()
                filters.Add(Filter.DefaultFilter)
                ' formName is inserted into the query text from the resources with String.Format.
                Using cmd As SqlClient.SqlCommand = con.CreateMsSqlCommand(String.Format(My.Resources.SelectFilterInForm, formName))
                    Using rd As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While rd.Read
                            filters.Add(New Filter(CType(rd("Код фильтра в форме"), Integer), CType(rd("Наименование фильтра"), String)))
                        End While
                        rd.Close()
                    End Using
                End Using
                cbx.DataSource = filters
                cbx.DisplayMember = "Name"
                cbx.ValueMember = "Cod"
            Catch
                ' Binding may already have happened when a later step throws; only the returned
                ' value is cleared.
                filters = Nothing
            Finally
                ' The connection is closed explicitly here and also disposed by the enclosing
                ' Using.
                con.SafeCloseConnection()
            End Try
        End Using
        Return filters
    End Function

    ''' <summary>
    ''' Shows the default store of the chosen user, or the "not assigned" text in three cases: when
    ''' currentMarketUser is -1, when the query returns no row, or when the query throws.
    ''' </summary>
    Private Sub SetMarketUserDefaultStore()
        Const noStore As String = "Склад по умолчанию не назначен!"
        Dim storeName As String = noStore
        ' -1 means no user is selected, and then the query is skipped.
        If currentMarketUser <> -1 Then
            Try

                Using con As New SqlClient.SqlConnection(Conf.ServiceConnectionString)
                    con.Open()
                    Using cmd As SqlClient.SqlCommand = con.CreateCommand
                        cmd.CommandText = My.Resources.WebMagazin_SelectDefaultStore
                        ' The parameter is the user code from EditWebMagazin, not the
                        ' currentMarketUser index checked above.
                        cmd.Parameters.AddWithValue("кодПользователя", EditWebMagazin.CodMarketUser)
                        Using rd As SqlClient.SqlDataReader = cmd.ExecuteReader
                            If rd.Read Then
                                storeName = CType(rd("Наименование склада"), String)
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End If
        storeUserForGuestOrderLabel.Text = storeName
    End Sub

    ''' <summary>
    ''' Central refresh after any edit. haveChanges is true when the settings differ from
    ''' refernceMagazin or when either key string has changed. It is set first because UpdateTitle
    ''' and UpdateCreateOrChangeButton read it.
    ''' </summary>
    Private Sub DetectChanges()
        haveChanges = WebMagazin.HaveChanges(refernceMagazin, EditWebMagazin) OrElse HaveUserKeyChanges() OrElse HaveSmtpKeyChanges()
        UpdateTitle()
        UpdateCreateOrChangeButton()
        UpdateCheckerButtons()
        UpdateSetupSiteButton()
        UpdateSmtpControls()
        UpdateStoreControls()
    End Sub

    Private Function HaveUserKeyChanges() As Boolean
        ' userKey is replaced only by EnterUserPassword, so this reports a change once a password
        ' has been entered successfully.
        Return (refernceMagazin.UserKey <> userKey)
    End Function
    Private Function HaveSmtpKeyChanges() As Boolean
        ' Compares the reference record's SMTP key with the form's current smtpKey field.
        Return (refernceMagazin.SmtpKey <> smtpKey)
    End Function

    ''' <summary>
    ''' Change detection runs only when the network folder dialog is confirmed with OK. Cancel
    ''' leaves the text box and haveChanges untouched.
    ''' </summary>
    Private Sub browseLocalExchangeDirectoryButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles browseLocalExchangeDirectoryButton.Click

        Using nbf As New NetworkBrowse
            nbf.SelectedPath = localExchangeDirectoryTextBox.Text
            nbf.Description = "Выберите директорию для обмена файлами с Веб магазином:"
            If nbf.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                localExchangeDirectoryTextBox.Text = nbf.SelectedPath
                DetectChanges()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Share filter: a share is excluded when it is not a disk share or is a special share, so only
    ''' ordinary disk shares are offered.
    ''' </summary>
    Private Sub ShareBrowseDialogFilter(ByVal sender As Object, ByVal e As ShareBrowseDialogEventArgs)
        e.ExcludeShare = Not (e.Share.ShareType = NetShareType.Disk) OrElse e.Share.Special
    End Sub

    Private Sub exchangeOnCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exchangeOnCheckBox.CheckedChanged
        ' inControlsUpdate is set while the form fills or reverts controls itself, so those
        ' programmatic changes are not counted as user edits.
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Schedule edits are noticed on Validated, i.e. when focus leaves the schedule control, not on
    ''' every keystroke.
    ''' </summary>
    Private Sub ScheduleControl_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exportScheduleControl.Validated, importScheduleControl.Validated
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub

    ''' <summary>
    ''' One handler covers several checkboxes that need nothing beyond change detection.
    ''' exportStoreCheckBox also reaches UpdateStoreControls this way.
    ''' </summary>
    Private Sub CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles smtpSslEnabledCheckBox.CheckedChanged, workWithAgentsCheckBox.CheckedChanged, agentAndContractUserCheckBox.CheckedChanged, withoutOrderLimitationCheckBox.CheckedChanged, exportStoreCheckBox.CheckedChanged, getOrderNewClientCheckBox.CheckedChanged
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Cancel returns False with nothing changed. On OK the account in the current process's user
    ''' domain is granted the service logon right. If the grant fails, an error is shown and False
    ''' is returned with userKey left as it was. Only after a successful grant is the password
    ''' encrypted into userKey, which HaveUserKeyChanges then compares.
    ''' </summary>
    Private Function EnterUserPassword(ByVal userName As String) As Boolean
        Using upf As New UserPasswordForm(userName)
            If upf.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then Return False
            Dim userDomain As String = Environment.UserDomainName

            Try
                SecUtils.AddAccountRights(userName, userDomain, upf.Password, Privilege.ServiceLogonName)
                Me.InfoBox("Учетной записи {0}@{1} было предоставлено право входа в качестве службы.", userName, userDomain)
            Catch ex As Exception
                Dim message As String = String.Format("Не могу предоставить учетной записи {0}@{1} право входа в качестве службы.", userName, userDomain)
                Me.ErrorBox(message, ex)

                Return False
            End Try

            userKey = CryptUtils.EncryptString(upf.Password)

            Return True
        End Using
    End Function

    Private Sub filterTovarComboBox_SelectionChangeCommitted( _
                                                                ByVal sender As System.Object, _
                                                                ByVal e As System.EventArgs) Handles filterTovarComboBox.SelectionChangeCommitted
        If inControlsUpdate Then Exit Sub
        ' The committed value is copied into codFilterTovar before change detection, so
        ' WebMagazin.HaveChanges can see it through EditWebMagazin.
        codFilterTovar = filterTovarComboBox.SelectedValue
        DetectChanges()
    End Sub

    Private Sub filterClientComboBox_SelectionChangeCommitted( _
                                                                ByVal sender As System.Object, _
                                                                ByVal e As System.EventArgs) Handles filterClientComboBox.SelectionChangeCommitted
        If inControlsUpdate Then Exit Sub
        codFilterClient = filterClientComboBox.SelectedValue
        DetectChanges()
    End Sub

    Private Sub tovarTreeComboBox_SelectionChangeCommitted( _
                                                                ByVal sender As System.Object, _
                                                                ByVal e As System.EventArgs) Handles tovarTreeComboBox.SelectionChangeCommitted
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Opening the import tab while no user is selected shows a prompt and drops down the user
    ''' list, so the user is chosen before import settings are edited.
    ''' </summary>
    Private Sub webMagazinTabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles webMagazinTabControl.SelectedIndexChanged
        If inControlsUpdate Then Exit Sub
        If webMagazinTabControl.SelectedTab.Equals(importTabPage) AndAlso marketUserComboBox.SelectedIndex = -1 Then
            Me.InfoBox("Необходимо выбрать 'Пользователя Маркет'")
            ShowComboBoxDropDownList(marketUserComboBox)
        End If
    End Sub

    ''' <summary>
    ''' Enter acts like Tab for the listed control types and is marked handled. Types are matched by
    ''' their exact class name, so a control of a derived class with another name is not covered.
    ''' The form receives keys typed in child controls only when KeyPreview is enabled.
    ''' </summary>
    Private Sub WebMagazinForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then

            Select Case Me.ActiveControl.GetType.Name
                Case "ComboBox", "TextBox", "NumericUpDown", "CheckBox"
                    If Me.ActiveControl IsNot Nothing Then
                        ' The arguments make the move go forward, skip non-tab-stop controls,
                        ' enter nested containers and wrap around at the end.
                        Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
                        e.Handled = True
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Checks the connection with the current unsaved edits taken from EditWebMagazin. Saying No to
    ''' the empty-password prompt cancels the check. The summary shows port 0 as the default port
    ''' and masks the password unless showPasswordCheckBox is checked.
    ''' </summary>
    Private Sub checkMySqlButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles checkMySqlButton.Click
        Dim mySqlInfo As MySqlInfo = EditWebMagazin.ToMySqlInfo
        Dim details As New StringBuilder

        If String.IsNullOrEmpty(mySqlInfo.Password) Then
            If Me.AskBoxYesNo("Пароль для соединения с базой MySql пустой!" + System.Environment.NewLine + "Продолжить проверку с пустым паролем?") = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
        End If
        details.Append("Адрес MySql сервера : ").AppendLine(mySqlInfo.Url)
        details.Append("Порт MySql сервера  : ").Append(mySqlInfo.Port)
        If mySqlInfo.Port = 0 Then
            details.AppendLine(" (будет использован порт по умолчанию 3306)")
        Else
            details.AppendLine()
        End If

        details.Append("Имя базы MySql      : ").AppendLine(mySqlInfo.BaseName)
        details.Append("Логин базы MySql    : ").AppendLine(mySqlInfo.UserName)
        details.Append("Пароль базы MySql   : ").AppendLine(If(showPasswordCheckBox.Checked, mySqlInfo.Password, "********"))

        Using chf As New CheckerForm(New MySqlChecker(mySqlInfo))
            chf.BackColor = Me.BackColor

            With chf
                ' The close button is reset to the system colour so it does not take the form
                ' colour just copied to the checker form.
                .cancelOrCloseButton.BackColor = SystemColors.Control
                .cancelOrCloseButton.UseVisualStyleBackColor = True
            End With

            chf.Text = "Проверка соединения с MySql сервером"
            chf.SettingsTitle = "Параметры для соединения с MySql сервером:"
            chf.SettingsMessage = details.ToString

            chf.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as the MySQL check, but FtpChecker receives the whole edited WebMagazin instead of
    ''' a separate info object.
    ''' </summary>
    Private Sub checkFtpButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles checkFtpButton.Click
        Dim magazin As WebMagazin = EditWebMagazin
        Dim details As New StringBuilder

        With magazin
            If String.IsNullOrEmpty(.FtpPassword) Then
                If Me.AskBoxYesNo("Пароль для соединения с FTP пустой!" + System.Environment.NewLine + "Продолжить проверку с пустым паролем?") = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If
            End If
            details.Append("Адрес FTP сервера  : ").AppendLine(.FtpUrl)
            details.Append("Порт FTP сервера   : ").Append(.FtpPort)
            If .FtpPort = 0 Then
                details.AppendLine(" (будет использован порт по умолчанию 21)")
            Else
                details.AppendLine()
            End If

            details.Append("Логин FTP сервера  : ").AppendLine(.FtpLogin)
            details.Append("Пароль FTP сервера : ").AppendLine(If(showPasswordCheckBox.Checked, .FtpPassword, "********"))
        End With

        Using chf As New CheckerForm(New FtpChecker(magazin))
            chf.BackColor = Me.BackColor
            chf.Text = "Проверка соединения с FTP сервером"
            chf.SettingsTitle = "Параметры для соединения с FTP сервером:"
            chf.SettingsMessage = details.ToString
            chf.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' The site is opened only after CanDoImportExportNow allows it. The last export time is read
    ''' from the saved record by cod, not from the edits.
    ''' </summary>
    Private Sub setupSiteButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles setupSiteButton.Click

        If CanDoImportExportNow("настройки сайт") Then

            Dim exportNeed As Boolean = False

            Try
                Dim lastExportTime As DateTime = WebMagazin.SelectByCode(Conf.ServiceConnectionString, cod).LastExportTime
                ' Duration makes the difference absolute, so a time a day or more away in either
                ' direction counts. For example, a last export 30 hours ago gives 30 h ≥ 24 h, and
                ' the user is asked whether to continue.
                If (lastExportTime - Date.UtcNow).Duration >= TimeSpan.FromDays(1) Then exportNeed = True
            Catch
                ' If the saved record or its time cannot be read, an export is assumed to be
                ' needed.
                exportNeed = True
            End Try

            If exportNeed AndAlso Me.AskBoxYesNo("Перед настройкой сайта сначала необходимо произвести экспорт." + System.Environment.NewLine + "Всё равно продолжить?") = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
            ' The admin page path is appended to the URL as typed and opened with the system's
            ' default handler for it.
            Process.Start(siteUrlTextBox.Text & "/html/online.html?com=admin")
        End If
    End Sub

    ''' <summary>
    ''' Disabled buttons receive no mouse events, so the tab page's own MouseMove finds the child
    ''' under the pointer. For a disabled check button it shows a tooltip listing the empty fields.
    ''' toolTipControl remembers which button's tip is open, so the tip is shown once per hover and
    ''' hidden when the pointer leaves both buttons.
    ''' </summary>
    Private Sub commonTabPage_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles commonTabPage.MouseMove
        Dim loc As Point = e.Location
        Dim ctrl As Control = commonTabPage.GetChildAtPoint(loc, GetChildAtPointSkip.Invisible Or GetChildAtPointSkip.Transparent)
        If checkMySqlButton.Equals(ctrl) Then
            If Not checkMySqlButton.Enabled AndAlso Not checkMySqlButton.Equals(toolTipControl) Then

                Dim msg As New StringBuilder

                msg.AppendLine("Для проверки соединение c базой MySql" + System.Environment.NewLine + "необходимо указать:")
                If String.IsNullOrEmpty(mySqlUrlTextBox.Text) Then
                    msg.AppendLine("Адрес MySql пустой,")
                End If

                If String.IsNullOrEmpty(mySqlDbNameTextBox.Text) Then
                    msg.AppendLine("Имя базы MySql пустое,")
                End If

                If String.IsNullOrEmpty(mySqlLoginTextBox.Text) Then
                    msg.AppendLine("Логин для базы MySql пустой")
                End If

                toolTipControl = checkMySqlButton

                Try
                    ' Errors from showing the tooltip are ignored; toolTipControl is already set,
                    ' so no retry happens during the same hover.
                    infoToolTip.Show(msg.ToString, commonTabPage, loc)
                Catch
                End Try
            End If
        ElseIf checkFtpButton.Equals(ctrl) Then
            If Not checkFtpButton.Enabled AndAlso Not checkFtpButton.Equals(toolTipControl) Then

                Dim msg As New StringBuilder

                msg.AppendLine("Для проверки соединение c FTP" + System.Environment.NewLine + "необходимо указать:")
                If String.IsNullOrEmpty(ftpUrlTextBox.Text) Then
                    msg.AppendLine("Адрес Ftp,")
                End If

                If String.IsNullOrEmpty(ftpLoginTextBox.Text) Then
                    msg.AppendLine("Логин для Ftp")
                End If

                If String.IsNullOrEmpty(ftpDirectoryTextBox.Text) Then
                    msg.AppendLine("Директорию на Ftp")
                End If

                toolTipControl = checkFtpButton

                Try
                    infoToolTip.Show(msg.ToString, commonTabPage, loc)
                Catch
                End Try

            End If
        Else
            If toolTipControl IsNot Nothing Then
                infoToolTip.Hide(toolTipControl)
                toolTipControl = Nothing
            End If
        End If
    End Sub

    Private Sub ftpDirectoryTextBox_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles ftpDirectoryTextBox.Enter
        ' Selecting all text on entry lets a typed path replace the old one at once.
        ftpDirectoryTextBox.SelectAll()
    End Sub
    Private Sub changeUserPasswordButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeUserPasswordButton.Click
        ' Re-enters the password for the user already selected. Change detection runs only when
        ' the grant succeeded.
        If EnterUserPassword(CType(marketUserComboBox.SelectedItem, MarketUser).Name) Then
            DetectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Choosing a different user requires that account's password. On failure the selection reverts
    ''' to currentMarketUser, with inControlsUpdate set so the revert does not re-enter this
    ''' handler. On success currentMarketUser takes the new index. The store label and change
    ''' detection run in every case.
    ''' </summary>
    Private Sub marketUserComboBox_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles marketUserComboBox.SelectionChangeCommitted
        If inControlsUpdate Then Exit Sub
        If marketUserComboBox.SelectedIndex <> -1 Then
            Dim newMarketUser As MarketUser = marketUsers(marketUserComboBox.SelectedIndex)
            If currentMarketUser <> marketUserComboBox.SelectedIndex Then
                If Not EnterUserPassword(newMarketUser.Name) Then
                    inControlsUpdate = True
                    ' When currentMarketUser is -1, this revert leaves the combo with no
                    ' selection.
                    marketUserComboBox.SelectedIndex = currentMarketUser
                    inControlsUpdate = False
                Else
                    currentMarketUser = marketUserComboBox.SelectedIndex
                End If
            End If
        End If

        SetMarketUserDefaultStore()
        DetectChanges()
    End Sub

    Private Sub filterStoreComboBox_SelectionChangeCommitted( _
                                                                ByVal sender As System.Object, _
                                                                ByVal e As System.EventArgs) Handles filterStoreComboBox.SelectionChangeCommitted
        If inControlsUpdate Then Exit Sub
        codFilterStore = filterStoreComboBox.SelectedValue
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Opens the store filter editor on its own connection. It uses the local machine's server, the
    ''' active base and Windows authentication, with pooling off. Afterwards the store list is
    ''' reloaded so new or renamed filters appear, and the returned filter code is selected. Errors
    ''' are swallowed, and the connection is always closed.
    ''' </summary>
    Private Sub changeFilterStoreButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeFilterStoreButton.Click

        Dim scsb As New SqlClient.SqlConnectionStringBuilder

        scsb.DataSource = Environment.MachineName
        scsb.InitialCatalog = Conf.ActiveBaseName
        scsb.IntegratedSecurity = True
        scsb.Pooling = False


        Dim con As New SqlClient.SqlConnection(scsb.ConnectionString)
        Try
            con.Open()
            Dim spid As Integer
            Try
                ' If the session id cannot be read, a fallback value derived from the form's
                ' window handle is passed instead.
                spid = Utils.ConnectionSpid(con)
            Catch
                spid = CInt(Handle) * 2
            End Try
            Using filterForm As New Market_lib.Работа_с_фильтром(Me, con, spid)
                filterForm.myfilter.Наименование_формы = FilterStore
                filterForm.CodFilter = filterStoreComboBox.SelectedValue
                filterForm.ShowDialog(Me)
                ' The code returned by the editor is kept even when the dialog is closed without a
                ' change.
                codFilterStore = filterForm.CodFilter
                LoadStoreFilter()
                DetectChanges()
            End Using
        Catch ex As Exception
        Finally
            Try
                con.Close()
                con.Dispose()
            Catch
            End Try
        End Try
    End Sub

    Private Sub guestPriceComboBox_SelectionChangeCommitted( _
                                                                ByVal sender As System.Object, _
                                                                ByVal e As System.EventArgs) Handles guestPriceComboBox.SelectionChangeCommitted
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub

    Private Sub notifyStatusChangedByEmailCheckBox_CheckedChanged( _
                                                                        ByVal sender As System.Object, _
                                                                        ByVal e As System.EventArgs) Handles notifyStatusChangedByEmailCheckBox.CheckedChanged, notifyManagerNewOrderCheckBox.CheckedChanged, notifyManagerNewClientCheckBox.CheckedChanged
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub

    Private Sub emailManagerRadioButton_CheckedChanged( _
                                                                ByVal sender As System.Object, _
                                                                ByVal e As System.EventArgs) Handles useEmailManagerRadioButton.CheckedChanged
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub

    Private Sub emailFromTextBox_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles emailFromTextBox.Validating
        ' An empty sender address is allowed. A non-empty invalid one cancels validation, keeping
        ' focus in the box after IsValidEmail shows its error.
        e.Cancel = Not String.IsNullOrEmpty(emailFromTextBox.Text.Trim) AndAlso Not IsValidEmail(emailFromTextBox.Text, False)
    End Sub
    ''' <summary>
    ''' Runs after validation succeeds for any of the three address boxes.
    ''' </summary>
    Private Sub emailFromTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles emailFromTextBox.Validated, emailManagerNewClientTextBox.Validated, emailManagerNewOrderTextBox.Validated
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub
    Private Sub splitByStoresRadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles splitByStoresRadioButton.CheckedChanged
        If inControlsUpdate Then Exit Sub
        DetectChanges()
    End Sub
    ''' <summary>
    ''' Creates the sync service client and returns False when that fails. The error is shown only
    ''' when showException is True.
    ''' </summary>
    Private Function InitRemoting(ByVal showException As Boolean) As Boolean
        Try
            webMagazinService = New WebMagazinSync.Client.WebMagazinService
            Return True
        Catch ex As Exception
            If showException Then
                Me.ErrorBox("Не могу подключиться к службе 'Синхронизация Веб магазинов'" + System.Environment.NewLine + "Попробуйте перезапустить службу.", ex)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dispose errors are ignored so cleanup never interrupts the caller.
    ''' </summary>
    Private Sub DoneRemoting()
        Try
            webMagazinService.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' An address is valid when the MailAddress constructor accepts the trimmed text. A Nothing
    ''' argument throws on Trim and is caught here, giving False. silent suppresses the error box.
    ''' </summary>
    Private Function IsValidEmail(ByVal email As String, ByVal silent As Boolean) As Boolean
        Try
            Dim addr As New System.Net.Mail.MailAddress(email.Trim)
            Return True
        Catch ex As Exception
            If Not silent Then
                Me.ErrorBox(String.Format("Не правильный E-mail.{0}{1}", Environment.NewLine, ex.Message))
            End If
            Return False
        End Try
    End Function

    Private Function IsValidEmails(ByVal emails As String) As Boolean
        If String.IsNullOrEmpty(emails) Then Return False
        Dim arr() As String = emails.Split(";"c)
        For Each email As String In arr
            If Not String.IsNullOrEmpty(email.Trim) AndAlso Not IsValidEmail(email, False) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Tells the sync service that this shop's settings in the active base changed. The client is
    ''' created silently, so an unreachable service shows nothing. A failed call shows an error, and
    ''' the client is disposed either way.
    ''' </summary>
    Public Sub RefreshService(ByVal webMagazinId As Integer)
        If InitRemoting(False) Then
            Try
                webMagazinService.SettingsChange(Conf.ActiveBaseName, webMagazinId)
            Catch ex As Exception
                Me.ErrorBox("Не удалось сообщить службе об изменениях." + System.Environment.NewLine + "Попробуйте перезапустить службу.", ex)
            Finally
                DoneRemoting()
            End Try
        End If
    End Sub

End Class
