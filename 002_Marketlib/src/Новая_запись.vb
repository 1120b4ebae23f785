' A dialog that creates a named filter record through the stored procedure Фильтр_новый and hands
' the result back through public fields. The caller sets Таблица, spid and Наименование_формы
' before showing it. Load checks access rights and resets Новый_Код to 0 and Новое_Наименование to
' empty. A successful save puts the procedure's return value into Новый_Код and the typed name
' into Новое_Наименование, so a caller can read them after the form closes.
Imports System.Data.SqlClient
Public Class Новая_запись

    Public Таблица As String
    Public spid As Integer
    Public Наименование_формы As String
    Public Новый_Код As Integer
    Public Новое_Наименование As String

    Private Sub Новая_запись_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The rights check is skipped for service connections. On refusal the form closes before
        ' the result fields are reset.
        If Not IsConnectionFromService(cnn) AndAlso Not Права_доступа_к_справочникам(Таблица, "", True) Then
            Me.Close()
            Exit Sub
        End If

        Select Case Таблица
            Case "Фильтр_в_формах"
                Надпись_Наименование.Text = "Наименование фильтра"
        End Select

        Новый_Код = 0
        Новое_Наименование = String.Empty

    End Sub


    Private Sub Новая_запись_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    End Sub
    Private Sub Выход_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Выход.Click
        Me.Close()
    End Sub

    Private Sub Запись_фильтра_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Запись_фильтра.Click
        Dim command As New SqlCommand

        Dim myParm As SqlParameter
        Dim MySQL As String


        ' An empty name never reaches the database. The user is told to fill the field and the
        ' form stays open.
        If Наименование.Text.Length = 0 Then
            MsgBox("Заполните поле !")
            Наименование.Focus()
            Exit Sub
        End If


        Select Case Таблица

            Case "Фильтр_в_формах"

        End Select


        Me.Cursor = Cursors.WaitCursor


        MySQL = "Фильтр_новый"

        ' From here on, any runtime error jumps to ErrorHandler.
        On Error GoTo ErrorHandler

        With command
            .Connection = cnn
            .CommandTimeout = 600

            .CommandText = MySQL

            .CommandType = CommandType.StoredProcedure


            myParm = .Parameters.Add("Return", SqlDbType.Int)
            myParm.Direction = ParameterDirection.ReturnValue

            myParm = .Parameters.Add("@spid", SqlDbType.Int)
            myParm.Direction = ParameterDirection.Input
            myParm.Value = spid

            myParm = .Parameters.Add("@Наименование_формы", SqlDbType.VarChar, 100)
            myParm.Direction = ParameterDirection.Input
            myParm.Value = Наименование_формы

            myParm = .Parameters.Add("@Наименование", SqlDbType.VarChar, 100)
            myParm.Direction = ParameterDirection.Input
            myParm.Value = Наименование.Text

            myParm = .Parameters.Add("@Сообщение", SqlDbType.VarChar, 300)
            myParm.Direction = ParameterDirection.Output

            .ExecuteNonQuery()

            ' A return of -1 means the procedure rejected the entry. Its @Сообщение text is shown
            ' and the form stays open with Новый_Код still 0.
            If .Parameters.Item("Return").Value = -1 Then
                Me.Cursor = Cursors.Arrow
                MsgBox(.Parameters.Item("@Сообщение").Value)
                .Dispose()
                Exit Sub
            Else
                Новый_Код = .Parameters.Item("Return").Value
                .Dispose()
            End If
        End With

            Me.Cursor = Cursors.Arrow

            Me.Close()

            Новое_Наименование = Наименование.Text

            Exit Sub


ErrorHandler:
            ' A reply of 4 to Вопрос_при_ошибке reruns the failing statement. Any other reply ends
            ' the save and leaves the result fields unchanged.
            If Вопрос_при_ошибке() = 4 Then Resume
            Me.Cursor = Cursors.Arrow
            Exit Sub

    End Sub

    Private Sub Наименование_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Наименование.KeyPress
        ' The Enter key (code 13) moves focus to the save button rather than saving.
        If Asc(e.KeyChar) = 13 Then
            Запись_фильтра.Focus()
        End If
    End Sub

End Class
