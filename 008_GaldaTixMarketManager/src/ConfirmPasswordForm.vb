' A modal dialog that asks for the password again. It closes with OK only when the typed text
' matches the password given to the constructor, and Cancel closes it with DialogResult.Cancel.
Imports GaldaTix.Utils.Forms

Public Class ConfirmPasswordForm

    Public Sub New(ByVal password As String)
        MyBase.New()

        Me.InitializeComponent()
        Me.referencePasswordValue = password
    End Sub

    Public ReadOnly Property ReferencePassword() As String
        Get
            Return Me.referencePasswordValue
        End Get
    End Property

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click

        ' CompareTo returns 0 only on a match. Any difference shows the warning and leaves the
        ' dialog open so the user can type again.
        If Me.ReferencePassword.CompareTo(Me.txtPassword.Text) <> 0 Then
            Me.WarningBox("Введен другой пароль")
            Return
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    Private referencePasswordValue As String

End Class
