' A modal dialog that takes a password twice for a named user and accepts it only if an
' interactive Windows logon with it succeeds. OK checks for a non-empty, matching entry, then
' tries the logon; success sets canClose and DialogResult, and failure shows an error and clears
' both boxes. FormClosing cancels every close until canClose is set by a successful OK or by the
' cancel button. Enter moves from the first box to the second, and from there triggers OK.
Imports GaldaTix.Utils.Security
Imports GaldaTix.Utils
Imports System.ComponentModel
Imports GaldaTix.Utils.Forms

Public Class UserPasswordForm
    Public Sub New(ByVal userName As String)
        InitializeComponent()
        userNameLabel.Text = userName
    End Sub

    ''' <summary>
    ''' Read by the caller after the dialog returns OK; it is the plain text from the box.
    ''' </summary>
    Public ReadOnly Property Password() As String
        Get
            Return passwordTextBox.Text
        End Get
    End Property

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        If String.IsNullOrEmpty(passwordTextBox.Text) Then
            Me.ErrorBox("Пароль не может быть пустым.")
        Else
            ' A case-sensitive, culture-aware comparison; only an exact match goes on to the logon
            ' check.
            If String.Compare(passwordTextBox.Text, confirmPasswordTextBox.Text) = 0 Then
                Try
                    ' The domain comes from the account running this program, not from the user
                    ' being checked.
                    CheckLogin(userNameLabel.Text, SystemInformation.UserDomainName, passwordTextBox.Text)
                    canClose = True
                    ' Mono closes at once when the button sets DialogResult, before canClose is set here.
                    Me.DialogResult = DialogResult.OK
                    Exit Sub
                Catch exc As Exception
                    Dim message = String.Format("Ошибка проверки входа пользователя '{0}'", userNameLabel.Text)
                    Me.ErrorBox(message, exc)
                End Try
            Else
                Me.ErrorBox("Пароль не был корректно подтвержден. Пароль и подтверждение должны совпадать.")
            End If
        End If

        ' Reached on every failed path, so a rejected entry is never left in either box.
        passwordTextBox.Text = String.Empty
        confirmPasswordTextBox.Text = String.Empty
        passwordTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Checks the credentials through SecUtils.LogonUser with an interactive logon; Using disposes
    ''' the returned object at once, so only success or an exception matters.
    ''' </summary>
    Private Shared Sub CheckLogin(ByVal name As String, ByVal domain As String, ByVal password As String)
        Using SecUtils.LogonUser(name, domain, SecUtils.StringToSecureString(password), LogonType.Interactive)
        End Using
    End Sub

    Private canClose As Boolean
    Private Sub UserPasswordForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Cancels every close, including the title-bar button, until canClose is set.
        e.Cancel = Not canClose
    End Sub

    Private Sub cancelEditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelEditButton.Click
        canClose = True
    End Sub

    Private Sub passwordTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles passwordTextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            confirmPasswordTextBox.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub confirmPasswordTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles confirmPasswordTextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Passes Nothing as the EventArgs, which okButton_Click never reads.
            okButton_Click(sender, Nothing)
        End If
    End Sub
End Class
