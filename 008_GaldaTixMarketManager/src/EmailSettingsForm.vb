Imports System.ComponentModel
Imports System.Net.Mail
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Utils.Net
Imports GaldaTix.Utils.Cryptography

Public Class EmailSettingsForm
#Region "Properties"
    ''' <summary>
    ''' Хранит ссылку на настройки, которые предоставляются в качестве образца
    ''' </summary>
    ''' <remarks></remarks>
    Private referenceEmailSettings As EmailSettings

    ''' <summary>
    ''' Создает объект с настройками, которые задаются конструктором формы
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EditEmailSettings() As EmailSettings
        Get
            ' MailAddress throws on empty or malformed text, so both address boxes must hold valid
            ' addresses whenever this is read. The password is encrypted again on every read.
            Return New EmailSettings( _
                New MailAddress(Me.emailAddressTextBox.Text), _
                New MailAddress(Me.emailSenderAddressTextBox.Text), _
                Me.emailSmtpServerTextBox.Text, _
                CInt(Me.emailSmtpPortUpDown.Value), _
                Me.emailLoginTextBox.Text, _
                If(Me.emailPasswordTextBox.Text = PasswordString, Me.referenceEmailSettings.SmtpPassword, CryptUtils.EncryptString(Me.emailPasswordTextBox.Text)), _
                Me.emailSslEnabledCheckBox.Checked)
        End Get
    End Property
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Создает объект
    ''' </summary>
    ''' <param name="emailSettings">Объект, на основании которого будут заполнены поля формы</param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal emailSettings As EmailSettings = Nothing)

        ' Этот вызов является обязательным.
        Me.InitializeComponent()

        ' Добавьте все разделители инициализации после вызова InitializeComponent().
        If emailSettings Is Nothing Then
            ' Without settings, the form compares against empty settings, so any entry counts as a
            ' change.
            Me.referenceEmailSettings = EmailSettings.EmptySettings()
        Else
            Me.referenceEmailSettings = emailSettings
            Me.emailAddressTextBox.Text = emailSettings.EmailAddress.Address
            Me.emailSenderAddressTextBox.Text = emailSettings.EmailSenderAddress.Address
            Me.emailSmtpServerTextBox.Text = emailSettings.SmtpServer
            Me.emailSmtpPortUpDown.Value = emailSettings.SmtpPort
            Me.emailLoginTextBox.Text = emailSettings.SmtpLogin
            Me.emailSslEnabledCheckBox.Checked = emailSettings.SmtpIsSslEnabled
        End If
        Me.DetectChanges()
    End Sub

    ''' <summary>
    ''' Текст поля пароля, пока пароль не вводили: сохраненный пароль не меняется.
    ''' </summary>
    Private Const PasswordString As String = "password"
#End Region
#Region "EventHandlers"
    ''' <summary>
    ''' Обработчик события ввода текста в поле e-mail адреса
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub emailAddressTextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles emailAddressTextBox.Validating
        ' Empty text passes here. Only non-empty text that MailAddress rejects cancels, which
        ' keeps focus in the box.
        e.Cancel = Not String.IsNullOrEmpty(Me.emailAddressTextBox.Text) AndAlso Not IsValidEmail(Me.emailAddressTextBox.Text)
    End Sub

    ''' <summary>
    ''' Обработчик события ввода адреса почты отправителя
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub emailSenderAddressTextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles emailSenderAddressTextBox.Validating
        e.Cancel = Not String.IsNullOrEmpty(Me.emailSenderAddressTextBox.Text) AndAlso Not IsValidEmail(Me.emailSenderAddressTextBox.Text)
    End Sub

    ''' <summary>
    ''' Обработчик события завершения ввода текста в любом текстовом поле
    ''' После вызова данного обработчика сравнивается образец получения настроек и настройки стоящие в форме
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub emailTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles emailSenderAddressTextBox.Validated, emailSmtpServerTextBox.Validated, emailLoginTextBox.Validated, emailAddressTextBox.Validated,
            emailPasswordTextBox.Validated, emailSmtpPortUpDown.ValueChanged, emailSslEnabledCheckBox.CheckedChanged
        ' Validated fires only after Validating was not cancelled, so the comparison never sees an
        ' address that was just rejected.
        Me.DetectChanges()
    End Sub

    ''' <summary>
    ''' Обновляет состояние элементов управления в зависимости от того нужно ли разрешить сохранение настоек
    ''' или нет.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DetectChanges()
        ' OK is enabled only when the entries differ from the settings the form was opened with,
        ' so unchanged settings cannot be confirmed.
        ' Both addresses must be filled in (EditEmailSettings builds them).
        If Me.referenceEmailSettings Is Nothing Then Return
        Me.btnOk.Enabled = IsValidEmail(Me.emailAddressTextBox.Text, True) AndAlso IsValidEmail(Me.emailSenderAddressTextBox.Text, True) AndAlso
            Me.referenceEmailSettings.CompareTo(Me.EditEmailSettings) <> 0
    End Sub

    ''' <summary>
    ''' Валидация почтового ящика
    ''' </summary>
    ''' <param name="email">E-mail</param>
    ''' <param name="silent">Указывает отображать ошибку на форме или нет</param>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Private Function IsValidEmail(ByVal email As String, Optional ByVal silent As Boolean = False) As Boolean
        Try
            ' The address is built only to see whether the constructor throws. Trimming lets
            ' surrounding spaces pass the check.
            Dim addr As New System.Net.Mail.MailAddress(email.Trim)
        Catch ex As Exception
            If Not silent Then
                Me.ErrorBox(String.Format("Не правильный E-mail." & ControlChars.NewLine & "{0}", ex.Message))
            End If
            Return False
        End Try
        Return True
    End Function

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' ShowDialog returns OK only through this path, and the caller then reads
        ' EditEmailSettings.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
#End Region
End Class
