Imports System.Data.SqlClient

''' <summary>
''' Editor of the saved filters of one form, rows of the table named by Таблица (Фильтр_в_формах)
''' whose [Наименование формы] is Наименование_формы. A name is changed in its cell (F2); Удалить deletes
''' the filter; Выбрать or a double click returns the filter's code in CodFilter. Closing without a
''' choice leaves CodFilter as the caller set it.
''' </summary>
Public Class Работа_с_таблицей
    Inherits System.Windows.Forms.Form

    Public Таблица As String
    Public Наименование_формы As String
    ''' <summary>
    ''' Receives the filter code on both sides of the dialog: at load, the row with this code
    ''' becomes the current row; Выбрать overwrites it with the code of the chosen row.
    ''' </summary>
    Public CodFilter As Integer
    ''' <summary>
    ''' Handed on by the filter dialog; no caller turns it on and the editor offers no default
    ''' filter choice.
    ''' </summary>
    Public ShowOptionDefaultFilter As Boolean

    ''' <summary>
    ''' The grid is bound at load to a DataTable whose column 0 is the hidden filter code and column
    ''' 1 the editable name; every handler reads the code from cell 0 and the name from cell 1.
    ''' </summary>
    Private WithEvents Список As New DataGridView
    Private WithEvents Выбрать As New Button
    Private WithEvents Удалить As New Button
    Private WithEvents Выход As New Button

    Public Sub New()
        Text = "Сохраненные фильтры"
        ClientSize = New Size(360, 300)
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        Выбрать.Text = "Выбрать"
        Выбрать.Width = 80
        Удалить.Image = My.Resources.Resources.Удалить22х22
        Выход.Image = My.Resources.Resources.Выход_22х22
        ' The buttons are laid out from the right edge leftwards: Выход at 360-40=320, Удалить at
        ' 280, and Выбрать, which has no image and keeps its width of 80, at 200. The top-right
        ' anchor keeps them against that edge when the form is resized.
        Dim x As Integer = ClientSize.Width
        For Each b As Button In New Button() {Выход, Удалить, Выбрать}
            b.Height = 33
            If b.Image IsNot Nothing Then b.Width = 40
            x -= b.Width
            b.Location = New Point(x, 2)
            b.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            Controls.Add(b)
        Next
        ' The grid fills the area below the 37-pixel button strip. Because editing starts only on
        ' F2, a double click does not open the editor, so it is free to act as Выбрать.
        With Список
            .Location = New Point(0, 37)
            .Size = New Size(ClientSize.Width, ClientSize.Height - 37)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            ' With no placeholder new row, every grid row is a loaded record and has a code in
            ' cell 0.
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .MultiSelect = False
            .EditMode = DataGridViewEditMode.EditOnF2
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .RowHeadersVisible = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End With
        Controls.Add(Список)
    End Sub

    ''' <summary>
    ''' The table name is wrapped in brackets and any ']' inside it is doubled, so "a]b" becomes
    ''' "[a]]b]" and cannot end the identifier early.
    ''' </summary>
    Private ReadOnly Property Имя_таблицы() As String
        Get
            Return "[" & Replace(Таблица, "]", "]]") & "]"
        End Get
    End Property

    ''' <summary>
    ''' Only the bracketed table name is formatted into the text at {0}; all values are passed as
    ''' parameters. The command uses the shared connection without opening it, so that connection
    ''' must already be open when the command runs.
    ''' </summary>
    Private Function Команда(ByVal sql As String) As SqlCommand
        Dim cmd As SqlCommand = Главный.cnn.CreateCommand
        cmd.CommandText = String.Format(sql, Имя_таблицы)
        Return cmd
    End Function

    Private Sub Работа_с_таблицей_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim t As New DataTable
        ' A form name of Nothing is sent as an empty string, so it matches only rows whose form
        ' name is empty.
        Using cmd As SqlCommand = Команда("SELECT [Код фильтра в форме], [Наименование фильтра] FROM {0} WHERE [Наименование формы]=@Наименование_формы ORDER BY [Наименование фильтра]")
            cmd.Parameters.AddWithValue("@Наименование_формы", If(Наименование_формы, String.Empty))
            Using rdr As SqlDataReader = cmd.ExecuteReader()
                t.Load(rdr)
            End Using
        End Using
        Список.DataSource = t
        Список.Columns(0).Visible = False
        Список.Columns(0).ReadOnly = True
        Список.Columns(1).HeaderText = "Наименование фильтра"
        ' Makes the row of the incoming CodFilter current and focuses its name cell; if no row
        ' matches, the grid keeps its default current cell.
        For Each row As DataGridViewRow In Список.Rows
            If CInt(row.Cells(0).Value) = CodFilter Then
                Список.CurrentCell = row.Cells(1)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rejects a name that is empty or only spaces. Cancelling keeps the cell in edit mode until a
    ''' name is entered. The check applies only to a dirty cell, so moving through an unchanged cell
    ''' is never blocked.
    ''' </summary>
    Private Sub Список_CellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs) Handles Список.CellValidating
        If e.ColumnIndex = 1 AndAlso Список.IsCurrentCellDirty AndAlso CStr(e.FormattedValue).Trim.Length = 0 Then
            MsgBox("Заполните поле !")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Each committed rename goes to the database at once, trimmed and keyed by the row's code;
    ''' events for the header row (-1) and for the code column are skipped.
    ''' </summary>
    Private Sub Список_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles Список.CellValueChanged
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Return
        Dim row As DataGridViewRow = Список.Rows(e.RowIndex)
        Using cmd As SqlCommand = Команда("UPDATE {0} SET [Наименование фильтра]=@Наименование WHERE [Код фильтра в форме]=@Код")
            cmd.Parameters.AddWithValue("@Наименование", CStr(row.Cells(1).Value).Trim)
            cmd.Parameters.AddWithValue("@Код", CInt(row.Cells(0).Value))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The row leaves the grid only after the DELETE has run, so if the DELETE throws, the row
    ''' stays on screen. Answering No leaves everything unchanged.
    ''' </summary>
    Private Sub Удалить_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Удалить.Click
        Dim row As DataGridViewRow = Список.CurrentRow
        If row Is Nothing Then Return
        If MessageBox.Show(Me, "Удалить фильтр '" & CStr(row.Cells(1).Value) & "'?", "Внимание!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Return
        Using cmd As SqlCommand = Команда("DELETE FROM {0} WHERE [Код фильтра в форме]=@Код")
            cmd.Parameters.AddWithValue("@Код", CInt(row.Cells(0).Value))
            cmd.ExecuteNonQuery()
        End Using
        Список.Rows.Remove(row)
    End Sub

    ''' <summary>
    ''' With an empty list there is no current row, so nothing happens and the form stays open.
    ''' </summary>
    Private Sub Выбрать_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Выбрать.Click
        If Список.CurrentRow Is Nothing Then Return
        CodFilter = CInt(Список.CurrentRow.Cells(0).Value)
        Close()
    End Sub

    ''' <summary>
    ''' A double click on a data row acts like Выбрать; clicks on the header row (index -1) are
    ''' ignored.
    ''' </summary>
    Private Sub Список_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles Список.CellDoubleClick
        If e.RowIndex >= 0 Then Выбрать.PerformClick()
    End Sub

    ''' <summary>
    ''' Closes without changing CodFilter.
    ''' </summary>
    Private Sub Выход_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Выход.Click
        Close()
    End Sub

End Class
