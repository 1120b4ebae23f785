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

    Public Sub New(ByVal mySqlConnectionString As String)
        InitializeComponent()
        Me.mySqlConnectionString = mySqlConnectionString
    End Sub

    Private Sub WebMagazinStatusForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            Dim marketStatuses As New DataTable
            Using adapter As New SqlDataAdapter(My.Resources.WebMagazin_SelectMarketStatus, Conf.ServiceConnectionString)
                adapter.Fill(marketStatuses)
            End Using
            ' Code 0: the web status matches no Market status.
            Dim none As DataRow = marketStatuses.NewRow()
            none("Код статуса") = 0
            none("Статусы документа") = "<нет>"
            marketStatuses.Rows.InsertAt(none, 0)
            marketStatusColumn.DataSource = marketStatuses
            Using adapter As New MySqlDataAdapter(My.Resources.WebMagazin_SelectWmStatus, mySqlConnectionString)
                adapter.Fill(webStatuses)
            End Using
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
    ''' A Market status missing from the list shows empty rather than as an error.
    ''' </summary>
    Private Sub statusGrid_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles statusGrid.DataError
        e.ThrowException = False
    End Sub

End Class
