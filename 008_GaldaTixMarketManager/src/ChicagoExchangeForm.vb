Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldaTix.Remoting.ChicagoExchange
Imports GaldaTix.Remoting.ChicagoExchange.Client
Imports GaldaTix.Utils
Imports GaldaTix.Utils.ChicagoExchange
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Utils.Db
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.Security

''' <summary>
''' ST-Chicago exchange settings of the database Conf.ActiveBaseName ([chicagoНастройки]), like LordaDorForm for
''' VEDK: saving notifies the ChicagoExchange service, "now" runs its export or import.
''' </summary>
Public Class ChicagoExchangeForm

    ''' <summary>
    ''' Key of this form's saved filters.
    ''' </summary>
    Const FilterFormName As String = "Экспорт в ST-Чикаго"

    ''' <summary>
    ''' Set while the code itself fills the controls, so that ValueChanged and the user-combo
    ''' handler ignore the events this filling raises.
    ''' </summary>
    Private inControlUpdate As Boolean
    ''' <summary>
    ''' Holds the settings as read at load: HaveChanges compares the edits against it, and
    ''' changeButton saves the edits through it.
    ''' </summary>
    Private referenceInfo As ChicagoExchangeInfo
    Private marketUsers As BindingList(Of MarketUser)
    ''' <summary>
    ''' The encrypted password of the chosen Market user. It comes from referenceInfo in
    ''' FillControls or from EnterUserPassword, and stays Nothing until a password is known, which
    ''' blocks saving.
    ''' </summary>
    Private userKey As CryptData
    ''' <summary>
    ''' The index in marketUsers of the accepted user, or -1. The combo is set back to this index
    ''' when a password entry for a new user is refused.
    ''' </summary>
    Private currentMarketUser As Integer
    ''' <summary>
    ''' Created anew by InitRemoting for each call to the service and disposed by DoneRemoting
    ''' afterwards.
    ''' </summary>
    Private chicagoService As ChicagoExchangeService

    Public Sub New()
        InitializeComponent()
        ' Index 0 is the default export-now type; ForceExport receives True only when index 1 is
        ' selected.
        exportNowTypeComboBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The edits are gathered anew on each read; with no user chosen its code is 0.
    ''' </summary>
    Private ReadOnly Property EditInfo() As ChicagoExchangeInfo
        Get
            Return New ChicagoExchangeInfo(exchangeActiveCheckBox.Checked, syncFolderPathTextBox.Text, _
                exportScheduleControl.Schedule, exportRestScheduleControl.Schedule, importScheduleControl.Schedule, _
                CInt(If(marketUserComboBox.SelectedIndex <> -1, marketUserComboBox.SelectedValue, 0)), userKey, _
                CInt(If(filterComboBox.SelectedIndex <> -1, filterComboBox.SelectedValue, 0)), _
                Decimal.ToInt32(depthDeleteOldDocsNumericUpDown.Value), Decimal.ToInt32(depthOfFullExportNumericUpDown.Value), _
                Decimal.ToInt32(priceListNumericUpDown.Value))
        End Get
    End Property

    Private ReadOnly Property HaveChanges() As Boolean
        Get
            ' The key is checked in addition to referenceInfo.HaveChanges, so a changed key on its
            ' own is enough to make the form count as changed.
            Return referenceInfo.HaveChanges(EditInfo) OrElse referenceInfo.UserKey <> userKey
        End Get
    End Property

    ''' <summary>
    ''' Load runs in a fixed order: the support check, then settings, users and filters with
    ''' inControlUpdate set, and only then FillControls, which needs referenceInfo and marketUsers.
    ''' A read error closes the form before FillControls runs.
    ''' </summary>
    Private Sub ChicagoExchangeForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            If Not ChicagoExchangeInfo.IsSupported(Conf.ServiceConnectionString) Then
                FormExtension.ErrorBox(Me, "Для поддержки 'Обмен с ST-Чикаго' требуется обновить Маркет!")
                Me.Close()
                Exit Sub
            End If
            inControlUpdate = True
            referenceInfo = ChicagoExchangeInfo.FromDb(Conf.ServiceConnectionString)
            marketUsers = New BindingList(Of MarketUser)
            ' The users come from a resource query. The combo shows each user's Name, and its
            ' SelectedValue is the user's Cod, which EditInfo stores as the user code.
            Using dataAdapter As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketUsers, Conf.ServiceConnectionString)
                Dim dataTable As New DataTable()
                dataAdapter.Fill(dataTable)
                For Each row As DataRow In dataTable.Rows
                    marketUsers.Add(New MarketUser(CInt(row("Код пользователя")), CStr(row("Имя пользователя"))))
                Next
            End Using
            marketUserComboBox.DisplayMember = "Name"
            marketUserComboBox.ValueMember = "Cod"
            marketUserComboBox.DataSource = marketUsers
            LoadFilters()
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка чтения настроек 'Обмен с ST-Чикаго'.", ex)
            Me.Close()
            ' Finally still runs after this Exit Sub, so inControlUpdate is cleared on the error
            ' path too.
            Exit Sub
        Finally
            inControlUpdate = False
        End Try
        FillControls()
        ' The last exchange times appear at once instead of waiting for the first timer tick.
        updateLastTimeTimer_Tick(Me, EventArgs.Empty)
        updateLastTimeTimer.Enabled = True
    End Sub

    Private Sub LoadFilters()
        ' Code 0 "по умолчанию" heads the list and matches the 0 that EditInfo stores when no
        ' filter is selected. The saved filters of FilterFormName follow, read over a separate
        ' connection from the service connection string.
        Dim filters As New List(Of KeyValuePair(Of Integer, String)) From {New KeyValuePair(Of Integer, String)(0, "по умолчанию")}
        Using connection As New SqlConnection(Conf.ServiceConnectionString)
            connection.Open()
            Using command As SqlCommand = MsSqlExtension.CreateMsSqlCommand(connection, String.Format(My.Resources.SelectFilterInForm, FilterFormName))
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        filters.Add(New KeyValuePair(Of Integer, String)(CInt(reader("Код фильтра в форме")), CStr(reader("Наименование фильтра"))))
                    End While
                End Using
            End Using
        End Using
        filterComboBox.DisplayMember = "Value"
        filterComboBox.ValueMember = "Key"
        filterComboBox.DataSource = filters
    End Sub

    Private Sub FillControls()
        inControlUpdate = True
        With referenceInfo
            exchangeActiveCheckBox.Checked = .Active
            syncFolderPathTextBox.Text = .SyncFolderPath
            filterComboBox.SelectedValue = .FormFilter
            ' Stored values are clamped to what the boxes accept, since NumericUpDown.Value throws
            ' outside Minimum..Maximum: negatives become 0 (a stored -3 shows as 0), and the
            ' full-export depth is also capped at MaxExportDepthInDays.
            priceListNumericUpDown.Value = Math.Max(0, .PriceList)
            depthOfFullExportNumericUpDown.Value = Math.Min(Math.Max(0, .DepthOfFullExport), ChicagoExchangeInfo.MaxExportDepthInDays)
            depthDeleteOldDocsNumericUpDown.Value = Math.Max(0, .DepthDeleteOldDocs)
            exportScheduleControl.Schedule = .ExportSchedule
            exportRestScheduleControl.Schedule = .ExportRestSchedule
            importScheduleControl.Schedule = .ImportSchedule
            ' Finds the saved user's index by code; a code missing from the list leaves the index
            ' at -1, so no user is selected and the stored key is dropped.
            currentMarketUser = -1
            For i As Integer = 0 To marketUsers.Count - 1
                If marketUsers(i).Cod = .IdMarketUser Then currentMarketUser = i
            Next
            ' The saved user's key is taken only when the user is found in the list.
            userKey = If(currentMarketUser <> -1, .UserKey, Nothing)
            changeMarketUserPasswordButton.Enabled = currentMarketUser <> -1
            marketUserComboBox.SelectedIndex = currentMarketUser
        End With
        inControlUpdate = False
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Puts "*" in the title and enables saving only while the edits differ from the saved
    ''' settings.
    ''' </summary>
    Private Sub DetectChanges()
        Dim changed As Boolean = HaveChanges
        Me.Text = "Обмен с ST-Чикаго" & If(changed, "*", String.Empty)
        changeButton.Enabled = changed
    End Sub

    ''' <summary>
    ''' One handler serves every editable field. The text box and the schedule controls report on
    ''' Validated, when focus leaves them; the filter combo reports only on a user's pick.
    ''' </summary>
    Private Sub ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles exchangeActiveCheckBox.CheckedChanged, _
        syncFolderPathTextBox.Validated, filterComboBox.SelectionChangeCommitted, priceListNumericUpDown.ValueChanged, _
        depthOfFullExportNumericUpDown.ValueChanged, depthDeleteOldDocsNumericUpDown.ValueChanged, _
        exportScheduleControl.Validated, exportRestScheduleControl.Validated, importScheduleControl.Validated
        ' Ignores events raised while controls are being filled and any that arrive before the
        ' settings have been read.
        If inControlUpdate OrElse referenceInfo Is Nothing Then Exit Sub
        DetectChanges()
    End Sub

    ''' <summary>
    ''' A typed number is taken when the field is left, as typed text is in the other forms: Mono's NumericUpDown
    ''' leaves the first edit after it set its own text unparsed (a one-digit code typed over the loaded 0).
    ''' </summary>
    Private Sub numericUpDown_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles priceListNumericUpDown.Validated, _
        depthOfFullExportNumericUpDown.Validated, depthDeleteOldDocsNumericUpDown.Validated
        Dim box As NumericUpDown = CType(sender, NumericUpDown)
        Dim typed As Decimal
        ' Clamps the typed number into the box's range; for example, with Maximum 100, typing 250
        ' gives 100. Text that does not parse leaves Value as it was. Setting Value raises
        ' ValueChanged, which updates the changed mark.
        If Decimal.TryParse(box.Text, typed) Then box.Value = Math.Min(Math.Max(typed, box.Minimum), box.Maximum)
    End Sub

    Private Sub syncFolderPathBrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles syncFolderPathBrowseButton.Click
        Using dialog As New FolderBrowserDialog With {.SelectedPath = syncFolderPathTextBox.Text}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            syncFolderPathTextBox.Text = dialog.SelectedPath
        End Using
        ' DetectChanges is called directly because setting Text from the dialog does not go
        ' through the box's Validated event.
        DetectChanges()
    End Sub

    Private Sub marketUserComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles marketUserComboBox.SelectionChangeCommitted
        ' A choice that selects nothing is ignored.
        If inControlUpdate OrElse marketUserComboBox.SelectedIndex = -1 Then Exit Sub
        ' A new user is taken only after its password is entered.
        If currentMarketUser <> marketUserComboBox.SelectedIndex Then
            If EnterUserPassword(marketUsers(marketUserComboBox.SelectedIndex).Name) Then
                currentMarketUser = marketUserComboBox.SelectedIndex
                changeMarketUserPasswordButton.Enabled = True
            Else
                ' The combo returns to the previously accepted user, or to no selection when that
                ' index is -1.
                inControlUpdate = True
                marketUserComboBox.SelectedIndex = currentMarketUser
                inControlUpdate = False
            End If
        End If
        DetectChanges()
    End Sub

    Private Sub changeMarketUserPasswordButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeMarketUserPasswordButton.Click
        ' A cancelled or failed password entry leaves userKey as it was, so the changed state is
        ' recomputed only after a success.
        If EnterUserPassword(marketUsers(marketUserComboBox.SelectedIndex).Name) Then DetectChanges()
    End Sub

    ''' <summary>
    ''' Grants the account the service logon right and keeps its password encrypted.
    ''' </summary>
    Private Function EnterUserPassword(ByVal userName As String) As Boolean
        ' The dialog comes first, then the logon-as-service right is granted to the account in the
        ' machine's user domain. Only if that grant succeeds is the password encrypted into
        ' userKey; a cancel or a failure returns False and leaves userKey untouched.
        Using userPassword As New UserPasswordForm(userName)
            If userPassword.ShowDialog(Me) = DialogResult.Cancel Then Return False
            Dim domain As String = SystemInformation.UserDomainName
            Try
                SecUtils.AddAccountRights(userName, domain, userPassword.Password, New Privilege() {Privilege.ServiceLogonName})
                FormExtension.InfoBox(Me, "Учетной записи {0}@{1} было предоставлено право входа в качестве службы.", userName, domain)
            Catch ex As Exception
                FormExtension.ErrorBox(Me, String.Format("Не могу предоставить учетной записи {0}@{1} право входа в качестве службы.", userName, domain), ex)
                Return False
            End Try
            userKey = CryptUtils.EncryptString(userPassword.Password)
        End Using
        Return True
    End Function

    Private Sub changeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeButton.Click
        ' Saving needs a chosen user with a known key; it then asks for confirmation, updates the
        ' database and notifies the service.
        If marketUserComboBox.SelectedIndex = -1 OrElse userKey Is Nothing Then
            FormExtension.ErrorBox(Me, "Не выбран 'Пользователь Маркета' или не введен его пароль." & vbNewLine & _
                                   "Изменение настроек 'Обмен с ST-Чикаго' не возможно!")
            Exit Sub
        End If
        If FormExtension.AskBoxYesNo(Me, "Изменить настройки 'Обмен с ST-Чикаго'?") = DialogResult.No Then Exit Sub
        Try
            ' If the update fails, the form stays open with the edits intact.
            referenceInfo.Update(Conf.ServiceConnectionString, EditInfo)
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка изменения настроек 'Обмен с ST-Чикаго'.", ex)
            Exit Sub
        End Try
        ' The settings are saved already: a service out of reach reads them on its next start.
        If InitRemoting(False) Then
            Try
                ' The service is told which database's settings changed. A failure here is only
                ' reported, and the form still closes because the save already stands.
                chicagoService.SettingsChanged(Conf.ActiveBaseName)
            Catch ex As Exception
                FormExtension.ErrorBox(Me, "Не удалось сообщить службе об изменениях." & vbNewLine & "Попробуйте перезапустить службу.", ex)
            Finally
                DoneRemoting()
            End Try
        End If
        Me.Close()
    End Sub

    Private Sub cancelEditButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cancelEditButton.Click
        ' Asks for confirmation only when there are unsaved edits; answering No keeps the form
        ' open.
        If HaveChanges AndAlso FormExtension.AskBoxYesNo(Me, "Настройки 'Обмен с ST-Чикаго' изменены." & vbNewLine & "Отменить изменения?") = DialogResult.No Then Exit Sub
        Me.Close()
    End Sub

    Private Sub exportNowOrImportNowButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles exportNowButton.Click, importNowButton.Click
        ' The sender decides between export and import. The action word also builds the messages,
        ' so "экспорт" plus "а" gives "экспорта", and Capitalize gives "Экспорт выполнен".
        Dim isExport As Boolean = exportNowButton.Equals(sender)
        Dim action As String = If(isExport, "экспорт", "импорт")
        ' The service works with the saved settings, so the edits are confirmed first.
        If HaveChanges OrElse Not exchangeActiveCheckBox.Checked Then
            FormExtension.InfoBox(Me, "Для {0}а сейчас необходимо выполнить условия:" & vbNewLine & _
                          "1. Изменения должны быть подтверждены" & vbNewLine & "2. Обмен должен быть включен", action)
            Exit Sub
        End If
        ' InitRemoting(True) shows its own error message when the service cannot be reached.
        If Not InitRemoting(True) Then Exit Sub
        Using New WaitCursor(Me)
            Try
                ' A job of Nothing means the service returned no job for the active database.
                Dim job As IChicagoExchangeJob = chicagoService.GetDatabaseJob(Conf.ActiveBaseName)
                If job Is Nothing Then
                    FormExtension.ErrorBox(Me, "Не удалось подключиться к службе обмена.")
                    Exit Sub
                End If
                ' ForceExport gets True when the second export type is selected; the result of
                ' either call decides between "выполнен" and "не выполнен".
                Dim done As Boolean = If(isExport, job.ForceExport(exportNowTypeComboBox.SelectedIndex = 1), job.ForceImport())
                FormExtension.InfoBox(Me, "{0} {1}.", Utils.Capitalize(action), If(done, "выполнен", "не выполнен"))
            Catch ex As Exception
                FormExtension.ErrorBox(Me, String.Format("Не удалось выполнить {0} сейчас." & vbNewLine & "Попробуйте перезапустить службу.", action), ex)
            Finally
                DoneRemoting()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Clearing the labels first means a failed read leaves them empty rather than stale. Errors
    ''' are swallowed because the timer keeps calling this handler, and the read reopens the
    ''' database each time.
    ''' </summary>
    Private Sub updateLastTimeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles updateLastTimeTimer.Tick
        lastExportTimeLabel.Text = String.Empty
        lastExportRestTimeLabel.Text = String.Empty
        lastImportTimeLabel.Text = String.Empty
        Try
            Using connection As SqlConnection = DbUtils.CreateServiceConnection(Conf.ActiveBaseName)
                connection.Open()
                Using reader As SqlDataReader = MsSqlExtension.ExecuteReader(connection, "select top 1 [Время последнего импорта], [Время последнего экспорта], [Время последнего экспорта остатков] from [chicagoНастройки]")
                    If reader.Read() Then
                        lastImportTimeLabel.Text = PrintUtcTime(ConvertUtils.SafeCastDateTime(reader("Время последнего импорта")))
                        lastExportTimeLabel.Text = PrintUtcTime(ConvertUtils.SafeCastDateTime(reader("Время последнего экспорта")))
                        lastExportRestTimeLabel.Text = PrintUtcTime(ConvertUtils.SafeCastDateTime(reader("Время последнего экспорта остатков")))
                    End If
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Times in the database are UTC; empty when no exchange has run yet.
    ''' </summary>
    Private Shared Function PrintUtcTime(ByVal time As DateTime) As String
        If time = DateTime.MinValue Then Return String.Empty
        ' The ticks are read as UTC whatever Kind the value arrives with, then shown in local
        ' time.
        Return Formater.ToString(New DateTime(time.Ticks, DateTimeKind.Utc).ToLocalTime, DateTimeFormat.LocalDateTime24, ".")
    End Function

    ''' <summary>
    ''' Each call creates a new service proxy. On failure it returns False and shows a message only
    ''' when showException is set; callers pair a True result with DoneRemoting in Finally.
    ''' </summary>
    Private Function InitRemoting(ByVal showException As Boolean) As Boolean
        Try
            chicagoService = New ChicagoExchangeService
            Return True
        Catch ex As Exception
            If showException Then
                FormExtension.ErrorBox(Me, "Не могу подключиться к службе 'Обмен с ST-Чикаго'" & vbNewLine & "Попробуйте перезапустить службу.", ex)
            End If
            Return False
        End Try
    End Function

    Private Sub DoneRemoting()
        Try
            ' Disposal errors are ignored so that they do not replace the result or error already
            ' shown.
            chicagoService.Dispose()
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        ' The timer is stopped on close so that its Tick does not keep querying the database for a
        ' closed form.
        updateLastTimeTimer.Enabled = False
        MyBase.OnClosed(e)
    End Sub

End Class
