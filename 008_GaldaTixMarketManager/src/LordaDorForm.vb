' Edits the exchange settings stored in the service database through a Windows Forms dialog. On
' load it checks support, reads a LordaDorInfo snapshot, fills the controls, and loads the Market
' users, saved filters, partners and contracts. Each edit handler ends in DetectChanges.
' DetectChanges builds a fresh LordaDorInfo from the controls through EditLordaDor, compares it
' and four encrypted values with the loaded snapshot, and updates the title asterisk and the save
' button. The inControlUpdate flag is raised while code rather than the user changes controls, so
' handlers skip change detection during loading and programmatic updates. Saving writes the edits
' back and then notifies the running exchange service. The export and import buttons also go
' through that service, except full export, which runs in-process.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports GaldaTix.Controls.ScheduleEditor
Imports GaldaTix.Remoting
Imports GaldaTix.Remoting.LordaDor
Imports GaldaTix.Remoting.LordaDor.Client
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Utils.Db
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.Security
Imports GaldaTix.Utils.LordaDor

Public Class LordaDorForm

    ''' <summary>
    ''' Raises the flag around InitializeComponent so that change handlers fired while the designer
    ''' sets initial values return early. At that point referenceLordaDorInfo is still Nothing.
    ''' </summary>
    Public Sub New()

        ' Этот вызов требуется конструктору форм Windows Form.
        Me.InControlUpdate = True
        Me.InitializeComponent()
        Me.InControlUpdate = False

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().

    End Sub

#Region "Fields"
    ''' <summary>
    ''' Form name used both to look up saved filters for the combo and to configure the filter
    ''' dialog, so both work with the same filter set.
    ''' </summary>
    Const FilterFormName As String = "Экспорт в ВЕДК"
    ''' <summary>
    ''' Placeholder shown in the three password boxes. While a box still holds it, the stored
    ''' encrypted password is kept rather than replaced.
    ''' </summary>
    Const passwordString As String = "password"

    ''' <summary>
    ''' True while code, not the user, is changing controls. Handlers check it and return early so
    ''' DetectChanges does not run on half-filled state or react to a programmatic revert.
    ''' </summary>
    Private inControlUpdate As Boolean

    ''' <summary>
    ''' Settings as read from the database on load. Every change check compares against it, and
    ''' saving calls Update on it.
    ''' </summary>
    Private referenceLordaDorInfo As LordaDorInfo
    Private haveChangesValue As Boolean

    Private marketUsers As BindingList(Of MarketUser)
    ''' <summary>
    ''' Encrypted password of the chosen Market user. Nothing means none has been entered or
    ''' accepted yet, and CheckMarketUserPassword then blocks saving.
    ''' </summary>
    Private userKey As CryptData
    ''' <summary>
    ''' Index in marketUsers of the accepted user, or -1 when the stored user id is 0 or not in the
    ''' list. The user combo is reverted to it when a password prompt is cancelled.
    ''' </summary>
    Private currentMarketUser As Integer

    ''' <summary>
    ''' Id of the chosen saved filter. Id 0 is the default entry that LoadFilter always lists first.
    ''' </summary>
    Private filterId As Integer
    Private savedFilterTovar As BindingList(Of Filter)

    ''' <summary>
    ''' contractId is saved with the settings; partnerId only decides which contracts are listed.
    ''' </summary>
    Private contractId As Integer
    Private partnerId As Integer

    ''' <summary>
    ''' Encrypted passwords kept apart from their text boxes, which only show the placeholder. They
    ''' change only when a box is validated with different text.
    ''' </summary>
    Private emailSmtpPassword As CryptData
    Private importPassword As CryptData
    Private proxyPassword As CryptData

    Private partners As BindingList(Of Partner)
    Private contracts As BindingList(Of Contract)

    ''' <summary>
    ''' Created for each remote operation by InitRemoting and disposed by DoneRemoting, so it is
    ''' only usable between those two calls.
    ''' </summary>
    Private lordaDorService As LordaDorService
#End Region

#Region "Oprerties"

    ''' <summary>
    ''' The setter only stores the value. Callers must refresh the title and save button afterwards,
    ''' as DetectChanges does.
    ''' </summary>
    Private Property HaveChanges() As Boolean
        Get
            Return Me.haveChangesValue
        End Get
        Set(ByVal value As Boolean)
            If value <> Me.haveChangesValue Then
                Me.haveChangesValue = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a new LordaDorInfo from the current controls and fields on each access, so every read
    ''' reflects the latest edits. With no user selected the user id is 0, and the decimal spinners
    ''' are converted to Int32.
    ''' </summary>
    Private ReadOnly Property EditLordaDor() As LordaDorInfo
        Get
            Return New LordaDorInfo(exchangeActiveCheckBox.Checked, syncFolderPathTextBox.Text, _
                        exportScheduleControl.Schedule, exportRestScheduleControl.Schedule, importScheduleControl.Schedule, _
                        CInt(If((marketUserComboBox.SelectedIndex) <> -1, marketUserComboBox.SelectedValue, 0)), _
                        userKey, Me.filterId, Decimal.ToInt32(depthDeleteOldDocsNumericUpDown.Value), Decimal.ToInt32(depthOfFullExportNumericUpDown.Value), Me.contractId, _
                        emailAddressTextBox.Text, emailSenderAddressTextBox.Text, emailSmtpServerTextBox.Text, Decimal.ToInt32(emailSmtpPortUpDown.Value), emailLoginTextBox.Text, _
                        emailSmtpPassword, emailSslEnabledCheckBox.Checked, importLoginTextBox.Text, importPassword, importWebServiceUrlTextBox.Text, proxyHostTextBox.Text, Decimal.ToInt32(proxyPortNumericUpDown.Value), proxyLoginTextBox.Text, proxyPassword)
        End Get
    End Property

#End Region

#Region "Form"
    Private Sub LordaDorForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            ' The form closes only when the check returns False. If the check throws, the error is
            ' shown and loading continues.
            If Not LordaDorInfo.IsSupported(Conf.ServiceConnectionString) Then
                FormExtension.ErrorBox(Me, "Для поддержки 'Обмен с ВЕДК' требуется обновить Маркет!")
                Me.Close()
                Exit Sub
            End If
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка проверки на совместимость 'Обмен с ВЕДК'.", ex)
        End Try

        ' Keeps handlers quiet while the loaders set control values. The order matters:
        ' FillLordaDor sets filterId and contractId, which the filter and partner loaders then
        ' select. A failing loader has already shown its error, so the flag is lowered and the
        ' form closes.
        Me.InControlUpdate = True
        If Not FillLordaDor() Then
            Me.InControlUpdate = False
            Me.Close()
            Exit Sub
        End If
        If Not LoadFormFilter() Then
            Me.InControlUpdate = False
            Me.Close()
            Exit Sub
        End If
        If Not LoadPartnersAndContracts() Then
            Me.InControlUpdate = False
            Me.Close()
            Exit Sub
        End If

        ' One initial check puts the title and save button in the unchanged state before the user
        ' edits anything.
        DetectChanges()
        Me.InControlUpdate = False

    End Sub

    Private Sub NumericUpDown_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _
        depthOfFullExportNumericUpDown.ValueChanged, emailSmtpPortUpDown.ValueChanged, _
        depthDeleteOldDocsNumericUpDown.ValueChanged, proxyPortNumericUpDown.ValueChanged
        If Me.inControlUpdate Then
            Exit Sub
        End If

        ' Bringing the deletion depth to 0 unchecks the delete-old-documents box. Because the flag
        ' is down, that box's handler then runs, disables the spinner and keeps it at 0.
        If sender.Equals(Me.depthDeleteOldDocsNumericUpDown) Then
            If Me.depthDeleteOldDocsNumericUpDown.Value = 0 Then
                Me.deleteOldDocsCheckBox.Checked = False
            End If
        End If

        DetectChanges()
    End Sub

    Private Sub CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _
        exchangeActiveCheckBox.CheckedChanged, deleteOldDocsCheckBox.CheckedChanged, emailSslEnabledCheckBox.CheckedChanged
        If Me.inControlUpdate Then
            Exit Sub
        End If

        ' Checking the box enables the spinner and sets 7 days; unchecking disables it and sets 0.
        ' This happens under the flag so the spinner handler does not react. For example, checking
        ' the box while the depth is 0 gives an enabled spinner showing 7.
        If sender.Equals(Me.deleteOldDocsCheckBox) Then
            Me.inControlUpdate = True
            Me.depthDeleteOldDocsNumericUpDown.Enabled = Me.deleteOldDocsCheckBox.Checked
            Me.depthDeleteOldDocsNumericUpDown.Value = If(Me.deleteOldDocsCheckBox.Checked, 7, 0)
            Me.inControlUpdate = False
        End If

        DetectChanges()
    End Sub

    ''' <summary>
    ''' Schedule controls report edits on Validated, when focus leaves them, so the save button
    ''' reflects a schedule edit only after that.
    ''' </summary>
    Private Sub xxxScheduleControl_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles _
        exportScheduleControl.Validated, importScheduleControl.Validated, exportRestScheduleControl.Validated
        If Me.inControlUpdate Then
            Exit Sub
        End If

        DetectChanges()
    End Sub

    Private Sub changeMarketUserPasswordButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeMarketUserPasswordButton.Click
        ' A successful prompt replaces userKey with the newly encrypted password, so a change
        ' check follows. Cancelling or a failed rights grant leaves userKey as it was.
        If EnterUserPassword(CType(Me.marketUserComboBox.SelectedItem, MarketUser).Name) Then
            DetectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Focuses the combo and sends F4 so its drop-down opens, leading the user straight to the
    ''' missing choice.
    ''' </summary>
    Private Shared Sub ShowComboBoxDropDownList(ByVal cbx As ComboBox)
        cbx.Focus()
        SendKeys.Send("{F4}")
    End Sub

    Private Sub changeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeButton.Click
        ' Saving requires a selected Market user, an entered password and a yes answer. An update
        ' error keeps the form open with the edits intact.
        If Not Me.CheckMarketUser() Then
            Exit Sub
        End If
        If Not Me.CheckMarketUserPassword() Then
            Exit Sub
        End If

        If FormExtension.AskBoxYesNo(Me, "Изменить настройки 'Обмен с ВЕДК'?") = Windows.Forms.DialogResult.No Then
            Exit Sub
        End If

        ' The notice appears only when the full-export depth was edited and now exceeds 92. A
        ' stored value above 92 that was left unchanged passes without it.
        If referenceLordaDorInfo.DepthOfFullExport <> EditLordaDor.DepthOfFullExport And _
            EditLordaDor.DepthOfFullExport > 92 Then

            FormExtension.InfoBox(Me, "Выбран период полной выгрузки больше 92 дня." + vbNewLine + _
            "При этом будут выгружены только документы за последние 92 дня от даты выгрузки." + vbNewLine + vbNewLine + _
            "Продолжить?")
        End If

        Try
            referenceLordaDorInfo.Update(Conf.ServiceConnectionString, Me.EditLordaDor)
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка изменения настроек 'Обмен с ВЕДК'.", ex)
            Exit Sub
        End Try

        ' Runs after the database write so the service reloads the saved settings. If the service
        ' client cannot be created, nothing is shown; a failed notification shows an error, but
        ' the form still closes.
        Me.RefreshService()

        Me.Close()
    End Sub

    Private Sub cancelEditButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cancelEditButton.Click
        ' Confirmation is asked only when there are unsaved changes; otherwise the form closes at
        ' once.
        If Me.HaveChanges Then
            Const MessageText As String = "Настройки 'Обмен с ВЕДК' изменены." + vbNewLine + _
                    "Отменить изменения?"
            If (FormExtension.AskBoxYesNo(Me, MessageText)) = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
        End If
        Me.Close()
    End Sub
#End Region

#Region "Common page"
    Private Sub marketUserComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles _
        marketUserComboBox.SelectionChangeCommitted
        If Me.inControlUpdate Then
            Exit Sub
        End If

        ' Choosing a different user requires that user's password. If the prompt is cancelled or
        ' fails, the combo goes back to currentMarketUser under the flag, so the revert is not
        ' treated as a new choice. Example: the current index is 0, the user picks 2 and cancels,
        ' and the combo returns to 0 while currentMarketUser stays 0.
        If Me.marketUserComboBox.SelectedIndex <> -1 Then
            Dim marketUser As MarketUser = Me.marketUsers.Item(Me.marketUserComboBox.SelectedIndex)
            If Me.currentMarketUser <> Me.marketUserComboBox.SelectedIndex Then
                If Not EnterUserPassword(marketUser.Name) Then
                    Me.inControlUpdate = True
                    Me.marketUserComboBox.SelectedIndex = Me.currentMarketUser
                    Me.inControlUpdate = False
                Else
                    Me.currentMarketUser = Me.marketUserComboBox.SelectedIndex
                End If
            End If
        End If

        DetectChanges()
    End Sub
#End Region

#Region "Export page"

    Private Sub exportNowOrImportNowButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _
        exportNowButton.Click, importNowButton.Click
        ' Index 1 of the export type combo passes True as exportRest to ForceExport, and index 2
        ' runs a full export. Any other index requests a normal export. Import ignores the combo.
        Dim exportRest As Boolean = Me.exportNowTypeComboBox.SelectedIndex = 1
        Dim isExport As Boolean = Me.exportNowButton.Equals(sender)
        Dim action As String = If(isExport, "экспорт", "импорт")

        ' Full export runs in this process with referenceLordaDorInfo, the settings as loaded
        ' rather than the edits on screen. It skips the service and the unsaved-changes check.
        If isExport And Me.exportNowTypeComboBox.SelectedIndex = 2 Then
            Using New WaitCursor(Me)
                Try
                    Dim exchangeUtils As New GaldaTix.NorsaLio.NorsaLio()
                    exchangeUtils.ExportFull(Conf.ActiveBaseName, Me.referenceLordaDorInfo)
                    FormExtension.InfoBox(Me, "{0} выполнен.", Utils.Capitalize(action))
                Catch ex As Exception
                    FormExtension.ErrorBox(Me, String.Format("Не удалось выполнить {0}.", action), ex)
                End Try
            End Using
            Exit Sub
        End If


        ' Service runs need saved settings and an active exchange. The service client is then
        ' created with its errors shown.
        If Not Me.CanDoImportExportNow(action) Then
            Exit Sub
        End If

        If Not Me.InitRemoting(True) Then
            Exit Sub
        End If

        Using New WaitCursor(Me)

            Dim lordaDorJob As ILordaDorJob = Nothing
            Try
                ' The job is looked up by the active database name. Nothing means the service has
                ' no job for this database, which is reported as a connection failure.
                lordaDorJob = Me.lordaDorService.GetDatabaseJob(Conf.ActiveBaseName)
                If lordaDorJob Is Nothing Then
                    FormExtension.ErrorBox(Me, "Не удалось подключиться к службе обмена.")
                    Exit Sub
                End If

                ' The wait cursor is set around the blocking call and cleared on both the success
                ' path and the error path.
                Me.UseWaitCursor = True
                If isExport Then
                    lordaDorJob.ForceExport(exportRest)
                Else
                    lordaDorJob.ForceImport()
                End If
                Me.UseWaitCursor = False

                FormExtension.InfoBox(Me, "{0} выполнен.", Utils.Capitalize(action))
            Catch ex As Exception
                Me.UseWaitCursor = False
                Const ErrorFormat As String = "Не удалось выполнить {0} сейчас." + vbNewLine + _
                    "Попробуйте перезапустить службу."

                FormExtension.ErrorBox(Me, String.Format(ErrorFormat, action), ex)
            Finally
                ' Releases the job reference and disposes the service client, whether the call
                ' succeeded, failed or returned early at the Nothing check.
                lordaDorJob = Nothing
                Me.DoneRemoting()
            End Try
        End Using
    End Sub

    Private Sub updateLastImportExportTimeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles updateLastImportExportTimeTimer.Tick
        ' Labels are cleared first, so a missing row, or any database error swallowed below,
        ' leaves them blank rather than showing stale times.
        Me.lastFullExportTimeLabel.Text = String.Empty
        Me.lastRestExportTimeLabel.Text = String.Empty
        Me.lastImportTimeLabel.Text = String.Empty

        Dim lastFullExportTime As DateTime
        Dim lastRestExportTime As DateTime
        Dim lastImportTime As DateTime

        Try
            Using sqlConnection As SqlConnection = DbUtils.CreateServiceConnection(Conf.ActiveBaseName)
                sqlConnection.Open()
                Try
                    ' Only the first row of the settings table is read. Each time goes through
                    ' PrintUtcTime, the same formatting used on load.
                    Using sqlDataReader As SqlDataReader = MsSqlExtension.ExecuteReader(sqlConnection, "select top 1 [Время последнего импорта], [Время последнего экспорта], [Время последнего экспорта остатков] from [VedkНастройки]")
                        If sqlDataReader.Read Then
                            lastImportTime = ConvertUtils.SafeCastDateTime(sqlDataReader("Время последнего импорта"))
                            lastFullExportTime = ConvertUtils.SafeCastDateTime(sqlDataReader("Время последнего экспорта"))
                            lastRestExportTime = ConvertUtils.SafeCastDateTime(sqlDataReader("Время последнего экспорта остатков"))

                            Me.lastFullExportTimeLabel.Text = Me.PrintUtcTime(lastFullExportTime)
                            Me.lastRestExportTimeLabel.Text = Me.PrintUtcTime(lastRestExportTime)
                            Me.lastImportTimeLabel.Text = Me.PrintUtcTime(lastImportTime)
                        End If
                        sqlDataReader.Close()
                    End Using
                Finally
                    DbUtils.SafeCloseConnection(sqlConnection)
                End Try
            End Using
        Catch
        End Try

    End Sub

    Private Sub syncFolderPathBrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles syncFolderPathBrowseButton.Click
        ' Cancelling the folder dialog leaves the path and the change state untouched.
        If Me.folderBrowserDialog1.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        Me.syncFolderPathTextBox.Text = Me.folderBrowserDialog1.SelectedPath
        DetectChanges()
    End Sub

    Private Sub changeFilterButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeFilterButton.Click
        ' The filter editor gets its own connection to the local machine's server and the active
        ' database, using Windows authentication with pooling off. It also gets a session number
        ' to work with.
        Dim connectionStringBuilder As New SqlConnectionStringBuilder
        connectionStringBuilder.DataSource = System.Environment.MachineName
        connectionStringBuilder.InitialCatalog = Conf.ActiveBaseName
        connectionStringBuilder.IntegratedSecurity = True
        connectionStringBuilder.Pooling = False

        Dim connection As New SqlConnection(connectionStringBuilder.ConnectionString)
        Try
            connection.Open()

            Dim spid As Integer
            Try
                ' If the server session id cannot be read, a number derived from the form's window
                ' handle is passed instead.
                spid = Utils.ConnectionSpid(connection)
            Catch
                spid = CInt(Me.Handle) * 2
            End Try

            Using Filter As New Market_lib.Работа_с_фильтром(Me, connection, spid)
                With Filter.myfilter
                    .Наименование_формы = FilterFormName
                End With

                ' The dialog starts at the filter selected in the combo, and the filter it ends on
                ' becomes filterId. The list is then reloaded so newly saved filters appear, and
                ' the combo reselects filterId.
                Filter.CodFilter = CInt(Me.filterComboBox.SelectedValue)
                Filter.ShowDialog(Me)
                Me.filterId = Filter.CodFilter

                Me.LoadFormFilter()
                Me.DetectChanges()
            End Using

        Catch
        Finally
            Try
                connection.Close()
                connection.Dispose()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Bound to SelectionChangeCommitted, which only user choices raise, so the programmatic
    ''' selection in LoadFormFilter does not reach here.
    ''' </summary>
    Private Sub filterComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles filterComboBox.SelectionChangeCommitted
        If Me.inControlUpdate Then
            Exit Sub
        End If
        Me.filterId = CInt(Me.filterComboBox.SelectedValue)
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Runs alongside NumericUpDown_ValueChanged for the same spinner; both only refresh the change
    ''' state.
    ''' </summary>
    Private Sub depthOfFullExportNumericUpDown_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles depthOfFullExportNumericUpDown.ValueChanged
        If Me.inControlUpdate Then
            Exit Sub
        End If
        DetectChanges()
    End Sub

    Private Sub partnerComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles partnerComboBox.SelectionChangeCommitted
        ' Picking a partner reloads its contracts and selects the first one. The contract handler
        ' is called directly because setting SelectedIndex in code does not raise
        ' SelectionChangeCommitted. With no contracts, or a failed load, the selection is cleared.
        If Me.partnerComboBox.SelectedValue Is Nothing Then
            Exit Sub
        End If

        Me.partnerId = CInt(Me.partnerComboBox.SelectedValue)
        Me.contracts = Me.LoadContracts(Me.partnerId, Me.contractComboBox)
        If Me.contracts Is Nothing OrElse Me.contracts.Count = 0 Then
            Me.contractComboBox.SelectedIndex = -1
        Else
            Me.contractComboBox.SelectedIndex = 0
            Me.contractComboBox_SelectionChangeCommitted(Me.contractComboBox, Nothing)
        End If
    End Sub

    Private Sub contractComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles contractComboBox.SelectionChangeCommitted
        ' No selected contract means contractId 0 and a Sender ID label with nothing after the
        ' colon. Otherwise the label shows the selected contract's SenderId.
        If Me.contractComboBox.SelectedValue Is Nothing Then
            Me.contractId = 0
            Me.SenderIdLabel.Text = "Sender ID : "
        Else
            Me.contractId = CInt(Me.contractComboBox.SelectedValue)
            Me.SenderIdLabel.Text = String.Format("Sender ID : {0}", CType(Me.contractComboBox.SelectedItem, Contract).SenderId)
        End If

        Me.DetectChanges()
    End Sub
#End Region

#Region "Import page"
    Private Sub emailTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles _
        proxyLoginTextBox.Validated, proxyHostTextBox.Validated, emailSmtpServerTextBox.Validated, _
        emailSenderAddressTextBox.Validated, emailLoginTextBox.Validated, emailAddressTextBox.Validated, _
        importWebServiceUrlTextBox.Validated, importLoginTextBox.Validated
        ' Text boxes report edits on Validated, when focus leaves them, so the title and save
        ' button update only after typing ends.
        If Me.inControlUpdate Then
            Exit Sub
        End If

        DetectChanges()
    End Sub

    Private Sub emailPasswordTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles emailPasswordTextBox.Validated
        ' Leaving the box with anything other than the placeholder stores that text encrypted.
        ' Leaving it untouched keeps the loaded value. Example: the box shows the placeholder, the
        ' user types a new password and tabs away, so emailSmtpPassword holds the new encryption
        ' and HaveSmtpPasswordChanges compares it with the stored one.
        If emailPasswordTextBox.Text <> passwordString Then
            Me.emailSmtpPassword = CryptUtils.EncryptString(emailPasswordTextBox.Text)
            DetectChanges()
        End If
    End Sub

    Private Sub importPasswordTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles importPasswordTextBox.Validated
        ' Same placeholder rule as the SMTP password, applied to the import web service password.
        If importPasswordTextBox.Text <> passwordString Then
            Me.importPassword = CryptUtils.EncryptString(importPasswordTextBox.Text)
            DetectChanges()
        End If
    End Sub

    Private Sub proxyPasswordTextBox_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles proxyPasswordTextBox.Validated
        ' Same placeholder rule, applied to the proxy password.
        If proxyPasswordTextBox.Text <> passwordString Then
            Me.proxyPassword = CryptUtils.EncryptString(proxyPasswordTextBox.Text)
            DetectChanges()
        End If
    End Sub
#End Region

#Region "Private"
    Private Function FillLordaDor() As Boolean
        ' Users load first because SafeMarketUser needs them to map the stored user id to a combo
        ' index. A failure here or in reading the settings returns False, which closes the form.
        If Not Me.LoadMarketUsers() Then
            Return False
        End If

        Try
            Me.referenceLordaDorInfo = LordaDorInfo.FromDb(Conf.ServiceConnectionString)
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка чтения настройки 'Обмен с ВЕДК'.", ex)
            Return False
        End Try

        ' The export-now type starts at index 0, a normal export through the service.
        Me.exportNowTypeComboBox.SelectedIndex = 0
        With Me.referenceLordaDorInfo
            Me.exchangeActiveCheckBox.Checked = .Active
            Me.syncFolderPathTextBox.Text = .SyncFolderPath

            Me.exportScheduleControl.Schedule = .ExportSchedule
            Me.exportRestScheduleControl.Schedule = .ExportRestSchedule
            Me.importScheduleControl.Schedule = .ImportSchedule

            ' The delete checkbox is derived from the stored depth: 0 means deletion is off and
            ' the spinner is disabled.
            Me.depthDeleteOldDocsNumericUpDown.Value = .DepthDeleteOldDocs
            Me.deleteOldDocsCheckBox.Checked = Me.depthDeleteOldDocsNumericUpDown.Value <> 0
            Me.depthDeleteOldDocsNumericUpDown.Enabled = Me.deleteOldDocsCheckBox.Checked
            Me.depthOfFullExportNumericUpDown.Value = .DepthOfFullExport
            Me.lastFullExportTimeLabel.Text = Me.PrintUtcTime(.LastExportTime)
            Me.lastRestExportTimeLabel.Text = Me.PrintUtcTime(.LastExportRestTime)
            Me.lastImportTimeLabel.Text = Me.PrintUtcTime(.LastImportTime)

            Me.currentMarketUser = Me.SafeMarketUser(.IdMarketUser)
            Me.filterId = .FormFilter
            Me.contractId = .Contract

            Me.emailAddressTextBox.Text = .EmailAddress
            Me.emailSenderAddressTextBox.Text = .EmailSenderAddress
            Me.emailSmtpServerTextBox.Text = .SmtpServer
            Me.emailSmtpPortUpDown.Value = .SmtpPort
            Me.emailLoginTextBox.Text = .SmtpLogin
            ' Password boxes get only the placeholder, while the encrypted values go into fields
            ' that EditLordaDor and the change checks use.
            Me.emailPasswordTextBox.Text = passwordString
            Me.emailSslEnabledCheckBox.Checked = .SmtpIsSslEnabled
            Me.emailSmtpPassword = .SmtpPassword

            Me.importWebServiceUrlTextBox.Text = .WebServiceUrl
            Me.importLoginTextBox.Text = .ImportLogin
            Me.importPasswordTextBox.Text = passwordString
            Me.importPassword = .ImportPassword

            Me.proxyHostTextBox.Text = .ProxyHost
            Me.proxyPortNumericUpDown.Value = .ProxyPort
            Me.proxyLoginTextBox.Text = .ProxyLogin
            Me.proxyPasswordTextBox.Text = passwordString
            Me.proxyPassword = .ProxyPassword

            ' The stored user key is kept only when the stored user was found. Otherwise userKey
            ' is Nothing, and a password must be entered before saving.
            If Me.currentMarketUser <> -1 Then
                Me.changeMarketUserPasswordButton.Enabled = True
                Me.userKey = .UserKey
            Else
                Me.changeMarketUserPasswordButton.Enabled = False
                Me.userKey = Nothing
            End If

            ' An index of -1 leaves the user combo with no selection.
            Me.marketUserComboBox.SelectedIndex = Me.currentMarketUser
        End With

        Return True
    End Function

    Private Function LoadMarketUsers() As Boolean
        Try
            Dim dataTable As New DataTable()
            ' The query text comes from project resources, and each row maps to a MarketUser. A
            ' query error or an empty result shows an error and returns False.
            Using dataAdapter As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketUsers, Conf.ServiceConnectionString)
                dataAdapter.Fill(dataTable)
            End Using

            Me.marketUsers = New BindingList(Of MarketUser)
            For Each row As DataRow In dataTable.Rows
                Me.marketUsers.Add(New MarketUser(CInt(row("Код пользователя")), CStr(row("Имя пользователя"))))
            Next

        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка получения списка пользователей Маркета", ex)
            Return False
        End Try

        If Me.marketUsers.Count = 0 Then
            FormExtension.ErrorBox(Me, "Не существуют пользователи программы Маркет." + vbNewLine + _
                                    "Создание или изменение настроек обмена с ВЕДК невозможно!")
            Return False
        End If


        ' Binds the combo so it shows Name and yields Cod as SelectedValue, which EditLordaDor and
        ' CheckMarketUser read.
        Me.marketUserComboBox.DisplayMember = "Name"
        Me.marketUserComboBox.ValueMember = "Cod"
        Me.marketUserComboBox.DataSource = Me.marketUsers

        Return True
    End Function

    Private Function SafeMarketUser(ByVal cod As Integer) As Integer
        ' Example: with users whose Cod values are 5 and 9, cod 9 returns 1, cod 7 returns -1, and
        ' cod 0 returns -1 without searching.
        If cod <= 0 Then
            Return -1
        End If
        For i As Integer = 0 To Me.marketUsers.Count - 1
            If Me.marketUsers(i).Cod = cod Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Sub DetectChanges()
        Try
            ' OrElse stops at the first difference found. Besides the settings comparison, the
            ' four encrypted values are compared separately with the loaded ones. On an error only
            ' a message is shown, and the title and button still refresh from the previous
            ' HaveChanges.
            Me.HaveChanges = Me.referenceLordaDorInfo.HaveChanges(Me.EditLordaDor) _
                OrElse Me.HaveUserKeyChanges() OrElse Me.HaveSmtpPasswordChanges() _
                OrElse Me.HaveImportPasswordChanges() OrElse Me.HaveProxyPasswordChanges()
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Error checking changes:" + ex.Message)
        End Try
        UpdateTitle()
        UpdateChangeButton()
    End Sub

    Private Sub UpdateTitle()
        Dim title As New StringBuilder
        title.Append("Обмен с ВЕДК")
        ' A trailing asterisk in the title marks unsaved changes.
        If Me.HaveChanges Then
            title.Append("*")
        End If
        Me.Text = title.ToString
    End Sub

    Private Sub UpdateChangeButton()
        Me.changeButton.Enabled = Me.HaveChanges
    End Sub

    ''' <summary>
    ''' This and the three functions below compare a loaded encrypted value with the current one,
    ''' using the inequality operator that CryptData provides.
    ''' </summary>
    Private Function HaveUserKeyChanges() As Boolean
        Return Me.referenceLordaDorInfo.UserKey <> Me.userKey
    End Function

    Private Function HaveSmtpPasswordChanges() As Boolean
        Return Me.referenceLordaDorInfo.SmtpPassword <> Me.emailSmtpPassword
    End Function

    Private Function HaveImportPasswordChanges() As Boolean
        Return Me.referenceLordaDorInfo.ImportPassword <> Me.importPassword
    End Function

    Private Function HaveProxyPasswordChanges() As Boolean
        Return Me.referenceLordaDorInfo.ProxyPassword <> Me.proxyPassword
    End Function

    Private Function PrintUtcTime(ByVal time As DateTime) As String
        ' DateTime.MinValue is printed as an empty label. Other values are relabelled as UTC
        ' without shifting their ticks and then converted to local time. For example, 10:00 read
        ' from the database shows as 13:00 on a machine three hours ahead of UTC.
        If time = DateTime.MinValue Then
            Return String.Empty
        Else
            Dim utcTime As New DateTime(time.Ticks, DateTimeKind.Utc)
            Return Formater.ToString(utcTime.ToLocalTime, DateTimeFormat.LocalDateTime24, ".")
        End If
    End Function

    Private Function EnterUserPassword(ByVal userName As String) As Boolean

        ' The entered password is accepted only after the account, in the current user's domain,
        ' is granted the log-on-as-service right with it. Any failure of that grant returns False
        ' and leaves userKey unchanged.
        Using userPassword As New UserPasswordForm(userName)
            If userPassword.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                Return False
            End If

            Dim domain As String = SystemInformation.UserDomainName
            Try
                SecUtils.AddAccountRights(userName, domain, userPassword.Password, New Privilege() {Privilege.ServiceLogonName})
                FormExtension.InfoBox(Me, "Учетной записи {0}@{1} было предоставлено право входа в качестве службы.", userName, domain)
            Catch ex As Exception
                FormExtension.ErrorBox(Me, String.Format("Не могу предоставить учетной записи {0}@{1} право входа в качестве службы.", userName, domain), ex)
                Return False
            End Try

            Me.userKey = CryptUtils.EncryptString(userPassword.Password)
        End Using
        Return True
    End Function

    Private Sub SwithToCommonTabPage()
        ' Switches to the common tab under the flag so no handler reacts to the change.
        Me.inControlUpdate = True
        If Not Me.lordaDorTabControl.SelectedTab.Equals(Me.commonTabPage) Then
            Me.lordaDorTabControl.SelectedTab = Me.commonTabPage
        End If
        Me.inControlUpdate = False
    End Sub

    Private Sub PressChangeUserPasswordButton()
        ' Focuses the change-password button and sends Enter, which clicks it and opens the
        ' password prompt for the selected user.
        Me.SwithToCommonTabPage()
        Me.changeMarketUserPasswordButton.Focus()
        SendKeys.Send("{ENTER}")
    End Sub

    Private Function CheckMarketUser() As Boolean
        ' With no user chosen, it shows an error, goes to the common tab and opens the user
        ' drop-down.
        If Me.marketUserComboBox.SelectedValue <> 0 Then
            Return True
        End If

        FormExtension.ErrorBox(Me, "Не выбран 'Пользователь Маркет' на закладке 'Общие'." + vbNewLine + _
                               "Изменение настроек 'Обмена с ВЕДК' не возможно!")
        Me.SwithToCommonTabPage()
        ShowComboBoxDropDownList(Me.marketUserComboBox)
        Return False
    End Function

    Private Function CheckMarketUserPassword() As Boolean
        ' Nothing here means no password was accepted since load, or the stored user was not
        ' found. The form then opens the password prompt.
        If Not Me.userKey Is Nothing Then
            Return True
        End If

        FormExtension.ErrorBox(Me, "Не введен пароль для 'Пользователь Маркета' на закладке 'Общие'." + vbNewLine + _
                               "Изменение настроек 'Обмен с ВЕДК' не возможно!")
        Me.PressChangeUserPasswordButton()
        Return False
    End Function

    Private Function CanDoImportExportNow(ByVal action As String) As Boolean
        ' Both conditions are checked against the form state, not the database: pending edits or
        ' an unchecked active box block an immediate run.
        If Me.HaveChanges OrElse Not Me.exchangeActiveCheckBox.Checked Then
            FormExtension.InfoBox(Me, "Для {0}а сейчас необходимо выполнить условия:" + vbNewLine + _
                          "1. Изменения должны быть подтверждены" + vbNewLine + _
                          "2. Обмен должен быть включен", action)
            Return False
        End If
        Return True
    End Function

    Private Function InitRemoting(ByVal showException As Boolean) As Boolean
        ' Only constructs the client. Errors are shown only when showException is set, which lets
        ' RefreshService fail quietly.
        Try
            Me.lordaDorService = New LordaDorService
            Return True
        Catch ex As Exception
            If showException Then
                FormExtension.ErrorBox(Me, "Не могу подключиться к службе 'Обмен с ВЕДК'" + vbNewLine + _
                                    "Попробуйте перезапустить службу.", ex)
            End If
            Return False
        End Try
    End Function

    Public Sub RefreshService()
        ' Tells the service to reload settings for the active database. The client is disposed
        ' afterwards whether or not the call failed.
        If Not Me.InitRemoting(False) Then
            Exit Sub
        End If
        Try
            Me.lordaDorService.SettingsChanged(Conf.ActiveBaseName)
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Не удалось сообщить службе об изменениях." + vbNewLine + _
                                   "Попробуйте перезапустить службу.", ex)
        Finally
            Me.DoneRemoting()
        End Try
    End Sub

    Private Sub DoneRemoting()
        ' Errors from Dispose are swallowed, so the cleanup in the callers' Finally blocks cannot
        ' raise.
        Try
            Me.lordaDorService.Dispose()
        Catch
        End Try
    End Sub
#End Region

#Region "Base class"
    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        ' Stops the refresh timer so its Tick does not update labels of a closed form.
        Me.updateLastImportExportTimeTimer.Enabled = False
        MyBase.OnClosed(e)
    End Sub
#End Region

#Region "Filters"
    Private Function LoadFormFilter() As Boolean
        ' Nothing from LoadFilter means loading failed and Load closes the form. Otherwise the
        ' combo is set to filterId.
        Me.savedFilterTovar = Me.LoadFilter(FilterFormName, Me.filterComboBox)
        If Me.savedFilterTovar Is Nothing Then
            Return False
        End If

        Me.filterComboBox.SelectedValue = Me.filterId

        Return True
    End Function

    Private Function LoadFilter(ByVal formName As String, ByVal cbx As ComboBox) As BindingList(Of Filter)
        ' The list always starts with DefaultFilter (code 0), followed by the filters saved for
        ' formName. The list is bound to the combo only on success, and any error returns Nothing.
        Dim filters As New BindingList(Of Filter)
        Using connection As New SqlConnection(Conf.ServiceConnectionString)
            Try
                connection.Open()
                filters.Add(Filter.DefaultFilter)
                Using command As SqlCommand = MsSqlExtension.CreateMsSqlCommand(connection, String.Format(My.Resources.SelectFilterInForm, formName))
                    Using sqlDataReader As SqlDataReader = command.ExecuteReader
                        Do While sqlDataReader.Read
                            filters.Add(New Filter(CInt(sqlDataReader("Код фильтра в форме")), CStr(sqlDataReader("Наименование фильтра"))))
                        Loop
                        sqlDataReader.Close()
                    End Using
                End Using

                cbx.DataSource = filters
                cbx.DisplayMember = "Name"
                cbx.ValueMember = "Cod"
            Catch
                filters = Nothing
            Finally
                DbUtils.SafeCloseConnection(connection)
            End Try
        End Using
        Return filters
    End Function

    ''' <summary>
    ''' Id and name pair for the filter combo. Name and Cod are its display and value members, and a
    ''' null name becomes an empty string.
    ''' </summary>
    Private Class Filter
        Private ReadOnly _codValue As Integer
        Private ReadOnly _nameValue As String

        ''' <summary>
        ''' Shared entry with code 0, listed first so that no saved filter can be chosen.
        ''' </summary>
        Public Shared ReadOnly DefaultFilter As New Filter(0, "по умолчанию")

        Public Sub New(ByVal cod As Integer, ByVal name As String)
            Me._codValue = cod
            Me._nameValue = If(name, String.Empty)
        End Sub
        Public ReadOnly Property Cod() As Integer
            Get
                Return Me._codValue
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return Me._nameValue
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Me._nameValue
        End Function
    End Class

#End Region

#Region "Partners and contracts"
    Private Function LoadPartnersAndContracts() As Boolean
        ' Only the contract id is stored, so its partner is looked up first. A failed lookup is
        ' ignored and leaves partnerId at 0.
        Me.partnerId = 0
        If Me.contractId > 0 Then
            Using connection As New SqlConnection(Conf.ServiceConnectionString)
                Try
                    connection.Open()
                    Using command As SqlCommand = MsSqlExtension.CreateMsSqlCommand(connection, String.Format(My.Resources.SelectPartnerFromContract, Me.contractId))
                        Using sqlDataReader As SqlDataReader = command.ExecuteReader
                            If sqlDataReader.Read Then
                                Me.partnerId = CInt(sqlDataReader("Код партнера в договоре"))
                            End If
                            sqlDataReader.Close()
                        End Using
                    End Using
                Catch
                Finally
                    DbUtils.SafeCloseConnection(connection)
                End Try
            End Using
        End If

        Me.partners = Me.LoadPartners(Me.partnerComboBox)
        If Me.partners Is Nothing Then
            Return False
        End If

        ' With no known partner, the partner list is loaded but no contract list, so the contract
        ' combo stays empty until a partner is picked.
        If Me.partnerId < 1 Then
            Return True
        End If

        ' Selecting in code does not raise SelectionChangeCommitted, so the partner's contracts
        ' are loaded and selected here directly.
        Me.partnerComboBox.SelectedValue = Me.partnerId
        Me.contracts = Me.LoadContracts(Me.partnerId, Me.contractComboBox)

        If Me.contractId > 0 Then
            Me.contractComboBox.SelectedValue = Me.contractId
            ' A stored contract that is not in the list, or a list that failed to load, leaves no item selected.
            If Me.contractComboBox.SelectedItem IsNot Nothing Then
                Me.SenderIdLabel.Text = String.Format("Sender ID : {0}", CType(Me.contractComboBox.SelectedItem, Contract).SenderId)
            End If
        End If

        Return True
    End Function

    Private Function LoadPartners(ByVal cbx As ComboBox) As BindingList(Of Partner)
        ' Same pattern as LoadFilter but with no default entry. Nothing on error makes Load close
        ' the form.
        Dim partners As New BindingList(Of Partner)
        Using connection As New SqlConnection(Conf.ServiceConnectionString)
            Try
                connection.Open()
                Using command As SqlCommand = MsSqlExtension.CreateMsSqlCommand( _
                                                    connection, String.Format(My.Resources.SelectPartners))
                    Using sqlDataReader As SqlDataReader = command.ExecuteReader
                        Do While sqlDataReader.Read
                            partners.Add(New Partner( _
                                                CInt(sqlDataReader("Код партнера")), _
                                                CStr(sqlDataReader("Наименование партнера"))))
                        Loop
                        sqlDataReader.Close()
                    End Using
                End Using

                cbx.DataSource = partners
                cbx.DisplayMember = "Name"
                cbx.ValueMember = "Cod"
            Catch
                partners = Nothing
            Finally
                DbUtils.SafeCloseConnection(connection)
            End Try
        End Using
        Return partners
    End Function

    Private Function LoadContracts(ByVal partnerId As Integer, ByVal cbx As ComboBox) As BindingList(Of Contract)
        ' Loads the contracts of one partner, keeping each row's third column as SenderId for the
        ' label. Nothing on error is treated by the partner handler like an empty list.
        Dim contracts As New BindingList(Of Contract)
        Using connection As New SqlConnection(Conf.ServiceConnectionString)
            Try
                connection.Open()
                Using command As SqlCommand = MsSqlExtension.CreateMsSqlCommand( _
                                                        connection, String.Format(My.Resources.SelectContracts, partnerId))
                    Using sqlDataReader As SqlDataReader = command.ExecuteReader
                        Do While sqlDataReader.Read
                            contracts.Add(New Contract( _
                                                CInt(sqlDataReader("Код договора")), _
                                                CStr(sqlDataReader("Наименование договора")), _
                                                CStr(sqlDataReader("Партнерский код нашей фирмы"))))
                        Loop
                        sqlDataReader.Close()
                    End Using
                End Using

                cbx.DataSource = contracts
                cbx.DisplayMember = "Name"
                cbx.ValueMember = "Cod"
            Catch
                contracts = Nothing
            Finally
                DbUtils.SafeCloseConnection(connection)
            End Try
        End Using
        Return contracts
    End Function

    ''' <summary>
    ''' Id and name pair bound to the partner combo, with a null name becoming an empty string.
    ''' </summary>
    Private Class Partner
        Private ReadOnly _codValue As Integer
        Private ReadOnly _nameValue As String

        Public Sub New(ByVal cod As Integer, ByVal name As String)
            Me._codValue = cod
            Me._nameValue = If(name, String.Empty)
        End Sub
        Public ReadOnly Property Cod() As Integer
            Get
                Return Me._codValue
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return Me._nameValue
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Me._nameValue
        End Function
    End Class

    ''' <summary>
    ''' Contract entry for the contract combo. It also carries SenderId, which is empty when the
    ''' constructor is called without it.
    ''' </summary>
    Private Class Contract
        Private ReadOnly _codValue As Integer
        Private ReadOnly _nameValue As String
        Private ReadOnly _senderId As String

        Public Sub New(ByVal cod As Integer, ByVal name As String, Optional ByVal senderId As String = "")
            Me._codValue = cod
            Me._nameValue = If(name, String.Empty)
            Me._senderId = senderId
        End Sub
        Public ReadOnly Property Cod() As Integer
            Get
                Return Me._codValue
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return Me._nameValue
            End Get
        End Property
        Public ReadOnly Property SenderId() As String
            Get
                Return Me._senderId
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Me._nameValue
        End Function
    End Class
#End Region
End Class
