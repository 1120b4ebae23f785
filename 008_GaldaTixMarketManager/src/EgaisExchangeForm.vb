' Edits the EGAIS exchange settings of the active base and pushes them to the exchange service. On
' load it reads market users and warehouses (Utm rows) from the database, then copies the stored
' EgaisExchangeInfo into the controls. Each later control event builds a new snapshot through
' EditEgaisExchange and compares it with the loaded settings to track unsaved changes. Choosing a
' user requires a password, which grants that account the service logon right and is kept
' encrypted as the user key. Saving writes the settings and notifies the service over remoting,
' and _inControlUpdate mutes change handling while code itself sets controls.
Imports System.Text
Imports GaldaTix.Remoting.EgaisExchange.Client
Imports GaldaTix.Utils.EgaisExchange
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.Security
Imports GaldaTix.Utils.Db
Imports GaldaTix.Utils.Db.MsSqlExtension
Imports GaldaTix.Remoting
Imports GaldaTix.Remoting.EgaisExchange
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldaTix.Utils

Public Class EgaisExchangeForm

    ''' <summary>
    ''' One row of the warehouse grid: Id and Name are fixed at construction, while IsSelected is
    ''' bound to the checkbox column and is also set by FillEgaisExchange from the stored list.
    ''' </summary>
    Private Class Utm
        Public Sub New(ByVal id As Integer, ByVal name As String)
            _idValue = id
            ' A null name becomes an empty string, so ToString and the Name column never yield
            ' Nothing.
            _nameValue = If(name, String.Empty)
        End Sub
        Public ReadOnly Property Id As Integer
            Get
                Return _idValue
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _nameValue
            End Get
        End Property
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(ByVal value As Boolean)
                If _isSelected <> value Then
                    _isSelected = value
                End If
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return _nameValue
        End Function

        Private ReadOnly _idValue As Integer
        Private ReadOnly _nameValue As String
        Private _isSelected As Boolean = False
    End Class

    ''' <summary>
    ''' Starts True so that events raised while the designer and Load fill the controls are ignored,
    ''' and every change handler checks it first; Load clears it only once filling is done.
    ''' </summary>
    Private _inControlUpdate As Boolean = True

    ''' <summary>
    ''' Builds a fresh settings object from the current controls on each read, so change detection
    ''' and saving both use the same snapshot. The user id is 0 when nothing is selected, and
    ''' _lastImportTime and _userKey are passed through as held by the form.
    ''' </summary>
    Private ReadOnly Property EditEgaisExchange() As EgaisExchangeInfo
        Get
            Return New EgaisExchangeInfo(exchangeActiveCheckBox.Checked, importScheduleControl.Schedule, _lastImportTime, CInt(If(marketUserComboBox.SelectedIndex <> -1, marketUserComboBox.SelectedValue, 0)), _userKey, UtmList)
        End Get
    End Property

    Private _egaisExchange As EgaisExchangeInfo
    Private _egaisExchangeService As EgaisExchangeService

    Private _haveChangesValue As Boolean
    Private Property HaveChanges() As Boolean
        Get
            Return _haveChangesValue
        End Get
        Set(ByVal value As Boolean)
            If value <> _haveChangesValue Then
                _haveChangesValue = value
            End If
        End Set
    End Property

    Private _lastImportTime As DateTime
    Private _currentMarketUser As Integer
    Private _userKey As CryptData
    Private _marketUsers As BindingList(Of MarketUser)
    Private _utms As BindingList(Of Utm)
    ''' <summary>
    ''' Serializes the selected ids with a semicolon on both sides, e.g. selected ids 3 and 7 give
    ''' ";3;7;" and no selection gives ";". The outer semicolons let FillEgaisExchange match a whole
    ''' id with Contains(";id;"), so id 1 never matches inside ";12;".
    ''' </summary>
    Private ReadOnly Property UtmList() As String
        Get
            If _utms Is Nothing Then
                Return ";"
            End If
            Dim builder As New StringBuilder(";")
            For Each u As Utm In _utms
                If u.IsSelected Then
                    builder.Append(u.Id)
                    builder.Append(";")
                End If
            Next
            Return builder.ToString()
        End Get
    End Property
    Private _selectedColIndex As Integer
    Private _IdColIndex As Integer

#Region "Form initialisation"
    ''' <summary>
    ''' The compatibility check closes the form when the database is not supported; if the check
    ''' itself throws, the error is shown and loading continues.
    ''' </summary>
    Private Sub EgaisExchangeForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            If Not EgaisExchangeInfo.IsSupported(Conf.ServiceConnectionString) Then
                Me.ErrorBox("Для поддержки 'Обмен с ЕГАИС' требуется обновить Маркет!")
                Me.Close()
                Exit Sub
            End If
        Catch ex As Exception
            Me.ErrorBox("Ошибка проверки на совместимость 'Обмен с ЕГАИС'.", ex)
        End Try

        _inControlUpdate = True

        ' Order matters: both lists must be loaded before FillEgaisExchange maps stored ids onto
        ' them, the grid is bound after the selection flags are set, and DetectChanges sets the
        ' initial title and button state.
        If Not FillEgaisExchange() Then
            _inControlUpdate = False
            Me.Close()
            Exit Sub
        End If
        InitUtmsGrid()
        DetectChanges()

        _inControlUpdate = False
    End Sub

    ''' <summary>
    ''' Copies the stored settings into the controls and form fields; fails, and so closes the form,
    ''' when either list is empty or unreadable or the settings cannot be read.
    ''' </summary>
    Private Function FillEgaisExchange() As Boolean
        If Not LoadMarketUsers() Then Return False
        If Not LoadUtms() Then Return False
        Try
            _egaisExchange = EgaisExchangeInfo.FromDb(Conf.ServiceConnectionString)
        Catch ex As Exception
            Me.ErrorBox("Ошибка чтения настройки 'Обмен с ЕГАИС'.", ex)
            Return False
        End Try
        With _egaisExchange
            exchangeActiveCheckBox.Checked = .Active
            importScheduleControl.Schedule = .ImportSchedule
            lastImportTimeLabel.Text = UtcTimeToString(.LastImportTime)

            ' A stored user that is absent from the list gives index -1: the password button is
            ' disabled and the key is cleared, so saving will later demand a password.
            _currentMarketUser = GetMarketUserIndex(.IdMarketUser)
            If _currentMarketUser <> -1 Then
                changeMarketUserPasswordButton.Enabled = True
                _userKey = .UserKey
            Else
                changeMarketUserPasswordButton.Enabled = False
                _userKey = Nothing
            End If
            ' For stored Stores ";3;7;", only the Utm rows with ids 3 and 7 get ticked; an empty
            ' or null value leaves all rows unticked.
            If Not String.IsNullOrEmpty(_egaisExchange.Stores) Then
                For Each utm As Utm In _utms
                    If _egaisExchange.Stores.Contains(";" & utm.Id.ToString() & ";") Then
                        utm.IsSelected = True
                    End If
                Next
            End If
            marketUserComboBox.SelectedIndex = _currentMarketUser
        End With
        Return True
    End Function

    ''' <summary>
    ''' Linear search by user code; returns -1 both for codes of zero or less, which mean no user,
    ''' and for codes not present in the loaded list.
    ''' </summary>
    Private Function GetMarketUserIndex(ByVal cod As Integer) As Integer
        If cod <= 0 Then Return -1
        For i As Integer = 0 To _marketUsers.Count - 1
            If _marketUsers(i).Cod = cod Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Fills the combo's source list from the query's user-code and user-name columns; an empty
    ''' result counts as failure because the settings cannot be saved without a user.
    ''' </summary>
    Private Function LoadMarketUsers() As Boolean
        Try
            Dim usersTable As New DataTable
            Using adapter As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketUsers, Conf.ServiceConnectionString)
                adapter.Fill(usersTable)
            End Using
            _marketUsers = New BindingList(Of MarketUser)
            For Each row As DataRow In usersTable.Rows
                _marketUsers.Add(New MarketUser(CInt(row("Код пользователя")), CStr(row("Имя пользователя"))))
            Next
        Catch ex As Exception
            Me.ErrorBox("Ошибка получения списка пользователей Маркета", ex)
            Return False
        End Try
        If _marketUsers.Count = 0 Then
            Me.ErrorBox("Не существуют пользователи программы Маркет." & vbNewLine & _
                "Создание или изменение настроек обмена с ЕГАИС невозможно!")
            Return False
        End If
        ' Display and value members are set before DataSource, so the combo shows Name and
        ' SelectedValue returns the user's Cod.
        marketUserComboBox.DisplayMember = "Name"
        marketUserComboBox.ValueMember = "Cod"
        marketUserComboBox.DataSource = _marketUsers
        Return True
    End Function

    ''' <summary>
    ''' Binds the columns to Utm properties by name; ticking SelectedCol writes straight into
    ''' IsSelected through the BindingList, which UtmList then reads.
    ''' </summary>
    Private Sub InitUtmsGrid()
        _selectedColIndex = SelectedCol.Index
        _IdColIndex = IdCol.Index
        SelectedCol.DataPropertyName = "IsSelected"
        NameCol.DataPropertyName = "Name"
        IdCol.DataPropertyName = "Id"
        UtmsDataGrid.DataSource = _utms
    End Sub

    ''' <summary>
    ''' Reads warehouse ids and names with a data reader into a new list; a read error or an empty
    ''' result returns False.
    ''' </summary>
    Private Function LoadUtms() As Boolean
        _utms = New BindingList(Of Utm)
        Using conn As New SqlConnection(Conf.ServiceConnectionString)
            Try
                conn.Open()
                Using cmd As SqlCommand = conn.CreateMsSqlCommand(String.Format(My.Resources.SelectUtms))
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            _utms.Add(New Utm(CInt(reader("Код склада")), CStr(reader("Склад"))))
                        End While
                        reader.Close()
                    End Using
                End Using
            Catch ex As Exception
                Me.ErrorBox("Ошибка загрузки списка УТМ", ex)
                Return False
            Finally
                ' Runs on every path, including the Return False inside the Catch, so the
                ' connection is closed whether or not loading succeeded.
                DbUtils.SafeCloseConnection(conn)
            End Try
        End Using
        If _utms.Count = 0 Then
            Me.ErrorBox("Отсутсвуют склады - УТМ." & vbNewLine & _
                "Создание или изменение настроек обмена с ЕГАИС невозможно!")
            Return False
        End If
        Return True
    End Function


#End Region ' Form initialisation

#Region "Detect changes"
    ''' <summary>
    ''' Compares the loaded settings with the current snapshot and the stored key with the form's
    ''' key; an error is only reported, and the title and save button are refreshed either way.
    ''' </summary>
    Private Sub DetectChanges()
        Try
            HaveChanges = _egaisExchange.HaveChanges(EditEgaisExchange) OrElse HaveUserKeyChanges()
        Catch ex As Exception
            Me.ErrorBox("Error checking changes:" & ex.Message)
        End Try
        UpdateTitle()
        UpdateChangeButton()
    End Sub

    Private Function HaveUserKeyChanges() As Boolean
        ' Differs after a new password is entered, and also when loading cleared the key because
        ' the stored user was not found.
        Return _egaisExchange.UserKey <> _userKey
    End Function

    Private Sub UpdateTitle()
        Dim builder As New StringBuilder()
        builder.Append("Обмен с ЕГАИС")
        ' An asterisk in the caption marks unsaved edits.
        If HaveChanges Then builder.Append("*")
        Me.Text = builder.ToString()
    End Sub

    Private Sub UpdateChangeButton()
        changeButton.Enabled = HaveChanges
    End Sub
#End Region ' Detect changes

#Region "Change settings"
    ''' <summary>
    ''' Checks run in order: a user is chosen, a key exists, and the user confirms. The service is
    ''' notified only after a successful write, and the form then closes; on a write error it stays
    ''' open with the edits kept.
    ''' </summary>
    Private Sub changeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeButton.Click
        If Not CheckMarketUser() Then Exit Sub
        If Not CheckMarketUserPassword() Then Exit Sub
        If Me.AskBoxYesNo("Изменить настройки 'Обмен с ЕГАИС'?") = Windows.Forms.DialogResult.No Then Exit Sub

        Try
            _egaisExchange.Update(Conf.ServiceConnectionString, EditEgaisExchange)
        Catch ex As Exception
            Me.ErrorBox("Ошибка изменения настроек 'Обмен с ЕГАИС'.", ex)
            Exit Sub
        End Try

        RefreshService()
        Me.Close()
    End Sub

    Private Function CheckMarketUser() As Boolean
        ' Zero is treated as no user, matching the 0 that EditEgaisExchange writes when the combo
        ' has no selection.
        If marketUserComboBox.SelectedValue <> 0 Then Return True

        Me.ErrorBox("Не выбран 'Пользователь Маркет'" & vbNewLine & _
            "Изменение настроек 'Обмена с ЕГАИС' не возможно!")
        ShowComboBoxDropDownList(marketUserComboBox)
        Return False
    End Function

    Private Shared Sub ShowComboBoxDropDownList(ByVal cbx As ComboBox)
        If cbx IsNot Nothing Then
            cbx.Focus()
            cbx.DroppedDown = True
        End If
    End Sub

    Private Function CheckMarketUserPassword() As Boolean
        If _userKey IsNot Nothing Then Return True

        Me.ErrorBox("Не введен пароль для 'Пользователь Маркета'" & vbNewLine & _
            "Изменение настроек 'Обмен с ЕГАИС' не возможно!")
        PressChangeUserPasswordButton()
        Return False
    End Function

    ''' <summary>
    ''' Focusing the button and sending Enter activates it, so its Click handler opens the password
    ''' dialog for the selected user.
    ''' </summary>
    Private Sub PressChangeUserPasswordButton()
        changeMarketUserPasswordButton.Focus()
        SendKeys.Send("{ENTER}")
    End Sub


#End Region ' Change settings

#Region "Service notification"
    ''' <summary>
    ''' Creates a service client without showing connection errors and skips notification if that
    ''' fails; otherwise it tells the service which base changed and always disposes the client.
    ''' </summary>
    Public Sub RefreshService()
        If InitRemoting(False) Then
            Try
                _egaisExchangeService.SettingsChanged(Conf.ActiveBaseName)
            Catch ex As Exception
                Me.ErrorBox("Не удалось сообщить службе об изменениях." & vbNewLine & _
                    "Попробуйте перезапустить службу.", ex)
            Finally
                DoneRemoting()
            End Try
        End If
    End Sub

    Private Function InitRemoting(ByVal showException As Boolean) As Boolean
        Try
            _egaisExchangeService = New EgaisExchangeService
            Return True
        Catch ex As Exception
            If showException Then
                Me.ErrorBox("Не могу подключиться к службе 'Обмен с ЕГАИС'" & vbNewLine & _
                    "Попробуйте перезапустить службу.", ex)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors from Dispose are swallowed so cleanup never replaces the message already shown.
    ''' </summary>
    Private Sub DoneRemoting()
        Try
            _egaisExchangeService.Dispose()
        Catch
        End Try
    End Sub
#End Region ' Service notification

#Region "Control events"
    ''' <summary>
    ''' The word inserted into the import messages; it is capitalized for the success message.
    ''' </summary>
    Const ImportExportTtl As String = "импорт"

    ''' <summary>
    ''' Switching to a different user requires a password: on cancel or failure, the combo is
    ''' reverted to the previous index under the update flag, and _currentMarketUser moves only on
    ''' success. Reselecting the same index needs no password.
    ''' </summary>
    Private Sub marketUserComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles marketUserComboBox.SelectionChangeCommitted
        If _inControlUpdate Then Exit Sub
        If marketUserComboBox.SelectedIndex <> -1 Then
            Dim selectedUser As MarketUser = _marketUsers(marketUserComboBox.SelectedIndex)
            If _currentMarketUser <> marketUserComboBox.SelectedIndex Then
                If Not EnterUserPassword(selectedUser.Name) Then
                    _inControlUpdate = True
                    marketUserComboBox.SelectedIndex = _currentMarketUser
                    _inControlUpdate = False
                Else
                    _currentMarketUser = marketUserComboBox.SelectedIndex
                End If
            End If
        End If
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Re-enters the password for the selected user; change detection reruns only when a new key
    ''' was stored.
    ''' </summary>
    Private Sub changeMarketUserPasswordButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles changeMarketUserPasswordButton.Click
        If EnterUserPassword(DirectCast(marketUserComboBox.SelectedItem, MarketUser).Name) Then
            DetectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Cancel returns False and leaves the key untouched; any other dialog result is accepted. The
    ''' account in the current Windows domain is granted the service logon right first, and only if
    ''' that succeeds is the password encrypted into _userKey.
    ''' </summary>
    Private Function EnterUserPassword(ByVal userName As String) As Boolean
        Using formPwd As New UserPasswordForm(userName)
            If formPwd.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then Return False
            Dim userDomain As String = SystemInformation.UserDomainName
            Try
                SecUtils.AddAccountRights(userName, userDomain, formPwd.Password, New Privilege() {Privilege.ServiceLogonName})
                Me.InfoBox("Учетной записи {0}@{1} было предоставлено право входа в качестве службы.", userName, userDomain)
            Catch ex As Exception
                Dim msg As String = String.Format("Не могу предоставить учетной записи {0}@{1} право входа в качестве службы.", userName, userDomain)
                Me.ErrorBox(msg, ex)
                Return False
            End Try
            _userKey = CryptUtils.EncryptString(formPwd.Password)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Grid edits, schedule validation and the active checkbox each rerun change detection unless
    ''' code is filling the controls.
    ''' </summary>
    Private Sub UtmsDataGrid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles UtmsDataGrid.CellValueChanged
        If _inControlUpdate Then Exit Sub
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Handled on Validated, so schedule edits are noticed once the control loses focus and passes
    ''' validation.
    ''' </summary>
    Private Sub importScheduleControl_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles importScheduleControl.Validated
        If _inControlUpdate Then Exit Sub
        DetectChanges()
    End Sub

    Private Sub exchangeActiveCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles exchangeActiveCheckBox.CheckedChanged
        If _inControlUpdate Then Exit Sub
        DetectChanges()
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when there are unsaved changes; otherwise it closes at once.
    ''' </summary>
    Private Sub cancelEditButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cancelEditButton.Click
        If HaveChanges Then
            Dim msg As String = "Настройки 'Обмен с ЕГАИС' изменены." & vbNewLine & "Отменить изменения?"
            If Me.AskBoxYesNo(msg) = Windows.Forms.DialogResult.No Then Exit Sub
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Requires saved and enabled settings, then connects with errors shown and fetches the job for
    ''' the active base. ForceImport runs synchronously under a wait cursor, and the client is
    ''' disposed in Finally on every path, including the early exit when no job is returned.
    ''' </summary>
    Private Sub importNowButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles importNowButton.Click
        If Not CanDoImportExportNow(ImportExportTtl) Then Exit Sub
        If Not InitRemoting(True) Then Exit Sub
        Using New WaitCursor(Me)
            Dim job As IEgaisExchangeJob = Nothing
            Try
                job = _egaisExchangeService.GetEgaisExchangeJob(Conf.ActiveBaseName)
                If job Is Nothing Then
                    Me.ErrorBox("Не удалось подключиться к службе обмена.")
                    Exit Sub
                End If
                Me.UseWaitCursor = True
                job.ForceImport()
                Me.UseWaitCursor = False
                Me.InfoBox("{0} выполнен.", Utils.Capitalize(ImportExportTtl))
            Catch ex As Exception
                Me.UseWaitCursor = False
                Dim msg As String = String.Format("Не удалось выполнить {0} сейчас." & vbNewLine & _
                    "Попробуйте перезапустить службу.", ImportExportTtl)
                Me.ErrorBox(msg, ex)
            Finally
                job = Nothing
                DoneRemoting()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Import is refused while edits are unsaved or exchange is switched off, and a message lists
    ''' both conditions.
    ''' </summary>
    Private Function CanDoImportExportNow(ByVal action As String) As Boolean
        If HaveChanges OrElse Not exchangeActiveCheckBox.Checked Then
            Me.InfoBox("Для {0}а сейчас необходимо выполнить условия:" & vbNewLine & _
                "1. Изменения должны быть подтверждены" & vbNewLine & _
                "2. Обмен должен быть включен", action)
            Return False
        End If
        Return True
    End Function
#End Region ' Control events
End Class
