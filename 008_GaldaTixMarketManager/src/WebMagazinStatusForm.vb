Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports GaldaTix.Utils.Forms

''' <summary>
''' Соответствие статусов заказов Веб магазина (таблица `статусы` его базы MySQL) статусам документов
''' Маркета: по нему служба WebMagazinSync переносит статусы документов Маркета на сайт.
''' </summary>
Public Class WebMagazinStatusForm
    Inherits Form

    Private ReadOnly mySqlConnectionString As String
    Private ReadOnly webStatuses As New DataTable
    Private ReadOnly statusGrid As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .AllowUserToAddRows = False, _
        .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly okButton As New Button With {.Text = "Сохранить", .AutoSize = True}
    Private ReadOnly closeButton As New Button With {.Text = "Отмена", .AutoSize = True, .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal mySqlConnectionString As String)
        Me.mySqlConnectionString = mySqlConnectionString
        Text = "Соответствие статусов заказов Веб магазина и Маркета"
        Size = New Size(500, 400)
        StartPosition = FormStartPosition.CenterParent
        CancelButton = closeButton
        statusGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Статус Веб магазина", .DataPropertyName = "Наименование_статуса", .ReadOnly = True})
        statusGrid.Columns.Add(New DataGridViewComboBoxColumn With {.HeaderText = "Статус Маркета", .DataPropertyName = "Код_статуса_маркета", _
            .ValueMember = "Код статуса", .DisplayMember = "Статусы документа"})
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        buttons.Controls.AddRange(New Control() {closeButton, okButton})
        Controls.Add(statusGrid)
        Controls.Add(buttons)
        AddHandler okButton.Click, AddressOf okButton_Click
        AddHandler statusGrid.DataError, AddressOf statusGrid_DataError
    End Sub

    Private Sub WebMagazinStatusForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            Dim marketStatuses As New DataTable
            Using adapter As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketStatus, Conf.ServiceConnectionString)
                adapter.Fill(marketStatuses)
            End Using
            ' Код 0 - статус Веб магазина ничему в Маркете не соответствует.
            Dim none As DataRow = marketStatuses.NewRow()
            none("Код статуса") = 0
            none("Статусы документа") = "<нет>"
            marketStatuses.Rows.InsertAt(none, 0)
            CType(statusGrid.Columns(1), DataGridViewComboBoxColumn).DataSource = marketStatuses
            Using adapter As New MySqlDataAdapter(My.Resources.WebMagazin_SelectWmStatus, mySqlConnectionString)
                adapter.Fill(webStatuses)
            End Using
            statusGrid.DataSource = webStatuses
        Catch ex As Exception
            Me.ErrorBox("Ошибка получения статусов заказов", ex)
            Me.Close()
        End Try
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        statusGrid.EndEdit()
        ' Строка, которую правили последней, остается в правке, пока ее не закончит список.
        BindingContext(webStatuses).EndCurrentEdit()
        Try
            Using connection As New MySqlConnection(mySqlConnectionString)
                connection.Open()
                For Each row As DataRow In webStatuses.Rows
                    If row.RowState <> DataRowState.Modified Then Continue For
                    Using command As New MySqlCommand(My.Resources.WebMagazin_WmUpdateStatus, connection)
                        command.Parameters.AddWithValue("@marketStatus", row("Код_статуса_маркета"))
                        command.Parameters.AddWithValue("@status", row("Код_статуса"))
                        command.ExecuteNonQuery()
                    End Using
                Next
            End Using
        Catch ex As Exception
            Me.ErrorBox("Ошибка сохранения соответствия статусов", ex)
            Exit Sub
        End Try
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Статус Маркета, которого нет в списке, показывается пустым, а не ошибкой.
    ''' </summary>
    Private Sub statusGrid_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
        e.ThrowException = False
    End Sub

End Class
