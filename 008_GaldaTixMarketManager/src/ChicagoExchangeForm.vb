Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldaTix.Controls.ScheduleEditor
Imports GaldaTix.Remoting.ChicagoExchange
Imports GaldaTix.Remoting.ChicagoExchange.Client
Imports GaldaTix.Utils
Imports GaldaTix.Utils.ChicagoExchange
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Utils.Db
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.Security

''' <summary>
''' Настройки обмена с ST-Чикаго базы Conf.ActiveBaseName ([chicagoНастройки]), как LordaDorForm для
''' ВЕДК: сохранение уведомляет службу ChicagoExchange, "сейчас" запускает ее экспорт или импорт.
''' </summary>
Public Class ChicagoExchangeForm
    Inherits Form

    ''' <summary>
    ''' Ключ сохраненных фильтров этой формы.
    ''' </summary>
    Const FilterFormName As String = "Экспорт в ST-Чикаго"

    Private inControlUpdate As Boolean
    Private referenceInfo As ChicagoExchangeInfo
    Private marketUsers As BindingList(Of MarketUser)
    Private userKey As CryptData
    Private currentMarketUser As Integer
    Private chicagoService As ChicagoExchangeService

    Private ReadOnly exchangeActiveCheckBox As New CheckBox With {.Text = "Обмен включен", .AutoSize = True}
    Private ReadOnly syncFolderPathTextBox As New TextBox With {.Width = 200}
    Private ReadOnly syncFolderPathBrowseButton As New Button With {.Text = "...", .Width = 30}
    Private ReadOnly marketUserComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private ReadOnly changeMarketUserPasswordButton As New Button With {.Text = "Пароль...", .Width = 70}
    Private ReadOnly filterComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private ReadOnly priceListNumericUpDown As New NumericUpDown With {.Maximum = Integer.MaxValue}
    Private ReadOnly depthOfFullExportNumericUpDown As New NumericUpDown With {.Maximum = ChicagoExchangeInfo.MaxExportDepthInDays}
    Private ReadOnly depthDeleteOldDocsNumericUpDown As New NumericUpDown With {.Maximum = Integer.MaxValue}
    Private ReadOnly exportScheduleControl As New ScheduleControl With {.Width = 240, .Height = 23, .EditorTitle = "Расписание экспорта"}
    Private ReadOnly exportRestScheduleControl As New ScheduleControl With {.Width = 240, .Height = 23, .EditorTitle = "Расписание экспорта остатков"}
    Private ReadOnly importScheduleControl As New ScheduleControl With {.Width = 240, .Height = 23, .EditorTitle = "Расписание импорта"}
    Private ReadOnly lastExportTimeLabel As New Label With {.AutoSize = True}
    Private ReadOnly lastExportRestTimeLabel As New Label With {.AutoSize = True}
    Private ReadOnly lastImportTimeLabel As New Label With {.AutoSize = True}
    Private ReadOnly exportNowTypeComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}
    Private ReadOnly exportNowButton As New Button With {.Text = "Экспортировать сейчас", .AutoSize = True}
    Private ReadOnly importNowButton As New Button With {.Text = "Импортировать сейчас", .AutoSize = True}
    Private ReadOnly changeButton As New Button With {.Text = "Изменить", .AutoSize = True}
    Private ReadOnly cancelEditButton As New Button With {.Text = "Отмена", .AutoSize = True}
    Private ReadOnly updateLastTimeTimer As New Timer With {.Interval = 10000}

    Public Sub New()
        inControlUpdate = True
        Text = "Обмен с ST-Чикаго"
        exportNowTypeComboBox.Items.AddRange(New Object() {"Полный экспорт", "Товарные остатки"})
        exportNowTypeComboBox.SelectedIndex = 0
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True, .Padding = New Padding(8)}
        AddRow(layout, Nothing, exchangeActiveCheckBox)
        AddRow(layout, "Папка синхронизации:", Pair(syncFolderPathTextBox, syncFolderPathBrowseButton))
        AddRow(layout, "Пользователь Маркета:", Pair(marketUserComboBox, changeMarketUserPasswordButton))
        AddRow(layout, "Фильтр:", filterComboBox)
        AddRow(layout, "Код прайса:", priceListNumericUpDown)
        AddRow(layout, "Глубина полного экспорта, дней:", depthOfFullExportNumericUpDown)
        AddRow(layout, "Удалять документы старше, дней:", depthDeleteOldDocsNumericUpDown)
        AddRow(layout, "Расписание экспорта:", exportScheduleControl)
        AddRow(layout, "Расписание экспорта остатков:", exportRestScheduleControl)
        AddRow(layout, "Расписание импорта:", importScheduleControl)
        AddRow(layout, "Последний экспорт:", lastExportTimeLabel)
        AddRow(layout, "Последний экспорт остатков:", lastExportRestTimeLabel)
        AddRow(layout, "Последний импорт:", lastImportTimeLabel)
        AddRow(layout, Nothing, Pair(exportNowTypeComboBox, exportNowButton))
        AddRow(layout, Nothing, importNowButton)
        AddRow(layout, Nothing, Pair(changeButton, cancelEditButton))
        Controls.Add(layout)
        AddHandler exchangeActiveCheckBox.CheckedChanged, AddressOf ValueChanged
        AddHandler syncFolderPathTextBox.Validated, AddressOf ValueChanged
        AddHandler filterComboBox.SelectionChangeCommitted, AddressOf ValueChanged
        AddHandler priceListNumericUpDown.ValueChanged, AddressOf ValueChanged
        AddHandler depthOfFullExportNumericUpDown.ValueChanged, AddressOf ValueChanged
        AddHandler depthDeleteOldDocsNumericUpDown.ValueChanged, AddressOf ValueChanged
        AddHandler exportScheduleControl.Validated, AddressOf ValueChanged
        AddHandler exportRestScheduleControl.Validated, AddressOf ValueChanged
        AddHandler importScheduleControl.Validated, AddressOf ValueChanged
        AddHandler syncFolderPathBrowseButton.Click, AddressOf syncFolderPathBrowseButton_Click
        AddHandler marketUserComboBox.SelectionChangeCommitted, AddressOf marketUserComboBox_SelectionChangeCommitted
        AddHandler changeMarketUserPasswordButton.Click, AddressOf changeMarketUserPasswordButton_Click
        AddHandler exportNowButton.Click, AddressOf exportNowOrImportNowButton_Click
        AddHandler importNowButton.Click, AddressOf exportNowOrImportNowButton_Click
        AddHandler changeButton.Click, AddressOf changeButton_Click
        AddHandler cancelEditButton.Click, AddressOf cancelEditButton_Click
        AddHandler updateLastTimeTimer.Tick, AddressOf updateLastTimeTimer_Tick
        inControlUpdate = False
    End Sub

    Private Shared Sub AddRow(ByVal layout As TableLayoutPanel, ByVal caption As String, ByVal control As Control)
        layout.Controls.Add(New Label With {.Text = If(caption, String.Empty), .AutoSize = True, .Anchor = AnchorStyles.Left})
        layout.Controls.Add(control)
    End Sub

    Private Shared Function Pair(ByVal ParamArray controls() As Control) As Control
        Dim panel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
        panel.Controls.AddRange(controls)
        Return panel
    End Function

    ''' <summary>
    ''' Правки собираются заново при каждом чтении; без выбранного пользователя его код 0.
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
            Return referenceInfo.HaveChanges(EditInfo) OrElse referenceInfo.UserKey <> userKey
        End Get
    End Property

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
            Exit Sub
        Finally
            inControlUpdate = False
        End Try
        FillControls()
        updateLastTimeTimer_Tick(Me, EventArgs.Empty)
        updateLastTimeTimer.Enabled = True
    End Sub

    Private Sub LoadFilters()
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
            priceListNumericUpDown.Value = Math.Max(0, .PriceList)
            depthOfFullExportNumericUpDown.Value = Math.Min(Math.Max(0, .DepthOfFullExport), ChicagoExchangeInfo.MaxExportDepthInDays)
            depthDeleteOldDocsNumericUpDown.Value = Math.Max(0, .DepthDeleteOldDocs)
            exportScheduleControl.Schedule = .ExportSchedule
            exportRestScheduleControl.Schedule = .ExportRestSchedule
            importScheduleControl.Schedule = .ImportSchedule
            currentMarketUser = -1
            For i As Integer = 0 To marketUsers.Count - 1
                If marketUsers(i).Cod = .IdMarketUser Then currentMarketUser = i
            Next
            ' Ключ сохраненного пользователя берется, только если пользователь найден в списке.
            userKey = If(currentMarketUser <> -1, .UserKey, Nothing)
            changeMarketUserPasswordButton.Enabled = currentMarketUser <> -1
            marketUserComboBox.SelectedIndex = currentMarketUser
        End With
        inControlUpdate = False
        DetectChanges()
    End Sub

    Private Sub DetectChanges()
        Dim changed As Boolean = HaveChanges
        Me.Text = "Обмен с ST-Чикаго" & If(changed, "*", String.Empty)
        changeButton.Enabled = changed
    End Sub

    Private Sub ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        If inControlUpdate OrElse referenceInfo Is Nothing Then Exit Sub
        DetectChanges()
    End Sub

    Private Sub syncFolderPathBrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New FolderBrowserDialog With {.SelectedPath = syncFolderPathTextBox.Text}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            syncFolderPathTextBox.Text = dialog.SelectedPath
        End Using
        DetectChanges()
    End Sub

    Private Sub marketUserComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
        If inControlUpdate OrElse marketUserComboBox.SelectedIndex = -1 Then Exit Sub
        ' Новый пользователь принимается только после ввода его пароля.
        If currentMarketUser <> marketUserComboBox.SelectedIndex Then
            If EnterUserPassword(marketUsers(marketUserComboBox.SelectedIndex).Name) Then
                currentMarketUser = marketUserComboBox.SelectedIndex
                changeMarketUserPasswordButton.Enabled = True
            Else
                inControlUpdate = True
                marketUserComboBox.SelectedIndex = currentMarketUser
                inControlUpdate = False
            End If
        End If
        DetectChanges()
    End Sub

    Private Sub changeMarketUserPasswordButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If EnterUserPassword(marketUsers(marketUserComboBox.SelectedIndex).Name) Then DetectChanges()
    End Sub

    ''' <summary>
    ''' Дает учетной записи право входа в качестве службы и хранит ее пароль зашифрованным.
    ''' </summary>
    Private Function EnterUserPassword(ByVal userName As String) As Boolean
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

    Private Sub changeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If marketUserComboBox.SelectedIndex = -1 OrElse userKey Is Nothing Then
            FormExtension.ErrorBox(Me, "Не выбран 'Пользователь Маркета' или не введен его пароль." & vbNewLine & _
                                   "Изменение настроек 'Обмен с ST-Чикаго' не возможно!")
            Exit Sub
        End If
        If FormExtension.AskBoxYesNo(Me, "Изменить настройки 'Обмен с ST-Чикаго'?") = DialogResult.No Then Exit Sub
        Try
            referenceInfo.Update(Conf.ServiceConnectionString, EditInfo)
        Catch ex As Exception
            FormExtension.ErrorBox(Me, "Ошибка изменения настроек 'Обмен с ST-Чикаго'.", ex)
            Exit Sub
        End Try
        ' Настройки уже записаны: недоступная служба узнает о них при следующем запуске.
        If InitRemoting(False) Then
            Try
                chicagoService.SettingsChanged(Conf.ActiveBaseName)
            Catch ex As Exception
                FormExtension.ErrorBox(Me, "Не удалось сообщить службе об изменениях." & vbNewLine & "Попробуйте перезапустить службу.", ex)
            Finally
                DoneRemoting()
            End Try
        End If
        Me.Close()
    End Sub

    Private Sub cancelEditButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If HaveChanges AndAlso FormExtension.AskBoxYesNo(Me, "Настройки 'Обмен с ST-Чикаго' изменены." & vbNewLine & "Отменить изменения?") = DialogResult.No Then Exit Sub
        Me.Close()
    End Sub

    Private Sub exportNowOrImportNowButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim isExport As Boolean = exportNowButton.Equals(sender)
        Dim action As String = If(isExport, "экспорт", "импорт")
        ' Служба работает с сохраненными настройками, поэтому правки сначала подтверждаются.
        If HaveChanges OrElse Not exchangeActiveCheckBox.Checked Then
            FormExtension.InfoBox(Me, "Для {0}а сейчас необходимо выполнить условия:" & vbNewLine & _
                          "1. Изменения должны быть подтверждены" & vbNewLine & "2. Обмен должен быть включен", action)
            Exit Sub
        End If
        If Not InitRemoting(True) Then Exit Sub
        Using New WaitCursor(Me)
            Try
                Dim job As IChicagoExchangeJob = chicagoService.GetDatabaseJob(Conf.ActiveBaseName)
                If job Is Nothing Then
                    FormExtension.ErrorBox(Me, "Не удалось подключиться к службе обмена.")
                    Exit Sub
                End If
                Dim done As Boolean = If(isExport, job.ForceExport(exportNowTypeComboBox.SelectedIndex = 1), job.ForceImport())
                FormExtension.InfoBox(Me, "{0} {1}.", Utils.Capitalize(action), If(done, "выполнен", "не выполнен"))
            Catch ex As Exception
                FormExtension.ErrorBox(Me, String.Format("Не удалось выполнить {0} сейчас." & vbNewLine & "Попробуйте перезапустить службу.", action), ex)
            Finally
                DoneRemoting()
            End Try
        End Using
    End Sub

    Private Sub updateLastTimeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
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
    ''' Время в базе - UTC; пусто, если обмена еще не было.
    ''' </summary>
    Private Shared Function PrintUtcTime(ByVal time As DateTime) As String
        If time = DateTime.MinValue Then Return String.Empty
        Return Formater.ToString(New DateTime(time.Ticks, DateTimeKind.Utc).ToLocalTime, DateTimeFormat.LocalDateTime24, ".")
    End Function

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
            chicagoService.Dispose()
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        updateLastTimeTimer.Enabled = False
        MyBase.OnClosed(e)
    End Sub

End Class
