Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports GaldaTix.Utils.Forms

''' <summary>
''' Maps the web shop's order statuses (table `статусы` of its MySQL database) to the Market's document
''' statuses; WebMagazinSync carries Market statuses over to the site by this mapping.
''' </summary>
Public Class WebMagazinStatusForm

    Private ReadOnly mySqlConnectionString As String
    Private ReadOnly webStatuses As New DataTable
    Private ReadOnly marketStatuses As New DataTable

    Public Sub New(ByVal mySqlConnectionString As String)
        InitializeComponent()
        Me.mySqlConnectionString = mySqlConnectionString
    End Sub

    Private Sub WebMagazinStatusForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            Using adapter As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketStatus, Conf.ServiceConnectionString)
                adapter.Fill(marketStatuses)
            End Using
            ' Code 0: the web status matches no Market status.
            Dim none As DataRow = marketStatuses.NewRow()
            none("Код статуса") = 0
            none("Статусы документа") = "<нет>"
            marketStatuses.Rows.InsertAt(none, 0)
            Using adapter As New MySqlDataAdapter(My.Resources.WebMagazin_SelectWmStatus, mySqlConnectionString)
                adapter.Fill(webStatuses)
            End Using
            ' Mono's combo cell neither shows a value by its DisplayMember nor parses the chosen text back by
            ' its ValueMember, so the cells hold Market status names, mapped to their codes on Save.
            webStatuses.Columns.Add("Статус_маркета", GetType(String))
            For Each status As DataRow In marketStatuses.Rows
                marketStatusColumn.Items.Add(status("Статусы документа"))
                For Each row As DataRow In webStatuses.Rows
                    If CInt(row("Код_статуса_маркета")) = CInt(status("Код статуса")) Then row("Статус_маркета") = status("Статусы документа")
                Next
            Next
            webStatuses.AcceptChanges()
            statusGrid.DataSource = webStatuses
        Catch ex As Exception
            Me.ErrorBox("Ошибка получения статусов заказов", ex)
            Me.Close()
        End Try
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles okButton.Click
        statusGrid.EndEdit()
        ' The row edited last stays in edit until the list ends it.
        BindingContext(webStatuses).EndCurrentEdit()
        Try
            Using connection As New MySqlConnection(mySqlConnectionString)
                connection.Open()
                For Each row As DataRow In webStatuses.Rows
                    Dim index As Integer = marketStatusColumn.Items.IndexOf(row("Статус_маркета"))
                    If row.RowState <> DataRowState.Modified OrElse index < 0 Then Continue For
                    Using command As New MySqlCommand(My.Resources.WebMagazin_WmUpdateStatus, connection)
                        command.Parameters.AddWithValue("@marketStatus", marketStatuses.Rows(index)("Код статуса"))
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
    ''' A Market status missing from the list shows empty rather than as an error.
    ''' </summary>
    Private Sub statusGrid_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles statusGrid.DataError
        e.ThrowException = False
    End Sub

End Class
