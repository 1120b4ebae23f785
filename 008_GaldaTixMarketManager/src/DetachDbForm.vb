' Lists the connections to the active database on this machine's SQL Server, lets the user end one
' host's sessions or every listed host's sessions, and detaches the database once the list is
' empty. FillDbConnections fills the grid and the readiness label from a resource query.
' DisconnectDbUser kills a host's session ids and stops at the first session that the check query
' reports. The detach button trusts the grid as last filled, then asks the owning menu form to
' rebuild its list of bases.
Imports System.Data.SqlClient
Imports GaldaTix.Configs
Imports GaldaTix.Utils.Forms
Imports SQLDMO

Public Class DetachDbForm
    Private Sub detach_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Appends the active database name in quotes to the caption set in the designer.
        detachGroupBox.Text = String.Format("{0} '{1}'", detachGroupBox.Text, Conf.ActiveBaseName)
        FillDbConnections()
    End Sub

    Private Sub FillDbConnections()

        connectionsDataGridView.Rows.Clear()
        ' Queries master on the default instance named after the local machine, using Windows
        ' authentication.
        Dim conStr As String = _
            String.Format("Data Source={0};Initial Catalog=master;Integrated Security=True", _
            Environment.MachineName)
        Dim connectionCount As Integer = 0
        Using conn As New SqlConnection(conStr)
            conn.Open()
            Using cmd As SqlCommand = conn.CreateCommand()
                cmd.CommandText = My.Resources.SelectDbConnections
                cmd.Parameters.AddWithValue("@baseName", Conf.ActiveBaseName)
                cmd.Parameters.AddWithValue("@compName", Environment.MachineName)
                Using dataReader As SqlDataReader = cmd.ExecuteReader()
                    With dataReader
                        While .Read()
                            ' Result column 0 goes to grid cell 0 and is later read as the host
                            ' name; result column 2, the user name, goes to cell 1; the date in
                            ' result column 1 goes to cell 2. Inserting at the running count keeps
                            ' the rows in reader order.
                            connectionsDataGridView.Rows.Insert(connectionCount, _
                             .GetString(0).Trim, .GetString(2).Trim, .GetDateTime(1))
                            connectionCount += 1
                        End While
                        .Close()
                    End With
                End Using
            End Using
            conn.Close()
        End Using

        connectionCountLabel.Text = connectionCount.ToString()

        ' The label reflects the count just read, and the detach button relies on the same rows.
        If connectionCount = 0 Then
            readyDetachStateLabel.ForeColor = Color.Green
            readyDetachStateLabel.Text = _
                "База готова к отключению."
        Else

            readyDetachStateLabel.ForeColor = Color.Red
            readyDetachStateLabel.Text = _
                "База НЕ готова к отключению."
        End If
    End Sub

    Private Sub connectionsContextMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles connectionsContextMenuStrip.Opening
        ' The strip's Location is in screen coordinates, so it is converted to grid client
        ' coordinates to find the row the menu opened over.
        Dim cursor As Point = connectionsDataGridView.PointToClient(connectionsContextMenuStrip.Location)
        Dim info As DataGridView.HitTestInfo = connectionsDataGridView.HitTest(cursor.X, cursor.Y)
        sendMessageToolStripMenuItem.Enabled = False
        ' A RowIndex below zero means a header or empty area, so there is no row to disconnect.
        If info.RowIndex < 0 Then
            disconnectUserToolStripMenuItem.Enabled = False
            Return
        End If
        disconnectUserToolStripMenuItem.Enabled = True
        ' Selecting the row makes it the one the disconnect handler reads through SelectedRows(0).
        connectionsDataGridView.Rows(info.RowIndex).Selected = True
    End Sub

    Private Sub sendMessageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles sendMessageToolStripMenuItem.Click

    End Sub

    Private Sub disconnectUserToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles disconnectUserToolStripMenuItem.Click
        Dim compName As String = CStr(connectionsDataGridView.SelectedRows(0).Cells(0).Value)
        Dim userName As String = CStr(connectionsDataGridView.SelectedRows(0).Cells(1).Value)
        DisconnectDbUser(compName, userName, False)
    End Sub

    Private Sub DisconnectDbUser(compName As String, userName As String, silent As Boolean)
        Try
            ' Считаем, что отключение прошло успешно (сильный оптимизм ;) )
            Dim success As Boolean = True

            Using conn As New SqlConnection
                conn.ConnectionString = _
                    String.Format _
                    ("Data Source={0};Initial Catalog=master;Integrated Security=True", _
                     System.Environment.MachineName)
                conn.Open()
                Using cmd As SqlCommand = conn.CreateCommand()

                    Dim connSpids As New List(Of Integer)

                    cmd.CommandText = My.Resources.SelectDbHostConnectionSpids
                    cmd.Parameters.AddWithValue("@baseName", Conf.ActiveBaseName)
                    cmd.Parameters.AddWithValue("@compName", compName)

                    Using dataReader As SqlDataReader = cmd.ExecuteReader()
                        With dataReader
                            While .Read()
                                ' GetInt16 expects the session id column to be a smallint.
                                connSpids.Add(.GetInt16(0))
                            End While
                            .Close()
                        End With
                    End Using
                    ' The parameters are cleared because the next command text declares only
                    ' @spidValue.
                    cmd.Parameters.Clear()

                    ' Проверяем, что пользователь не держит таблицы базы
                    For Each connectionSpid As Integer In connSpids
                        cmd.CommandText = My.Resources.SelectOneDbUsedObjectBySpid
                        cmd.Parameters.AddWithValue("@spidValue", connectionSpid)
                        Using dataReader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                            ' Each session overwrites the flag. A single returned row marks the
                            ' session as using database objects, and sessions killed earlier in
                            ' the loop stay killed.
                            success = Not dataReader.HasRows
                            dataReader.Close()
                        End Using
                        If success = False Then
                            ' Один из пользователей держит таблицы базы.
                            ' Прерываем действие
                            Exit For
                        End If
                        cmd.Parameters.Clear()
                        ' KILL takes no parameters, so the id is formatted into the text. Because
                        ' it is an Integer, only digits reach the command.
                        cmd.CommandText = String.Format("KILL {0}", connectionSpid)
                        cmd.ExecuteNonQuery()
                    Next
                End Using
                conn.Close()
            End Using

            ' In silent mode, used by the bulk reset, no message box appears and the grid is not
            ' refreshed here.
            If Not silent Then
                If success Then
                    Me.InfoBox("Пользователь {0} отключен.", userName)
                    FillDbConnections()
                Else
                    Me.InfoBox("Пользователь {0} работает с таблицами", userName)
                End If
            End If

        Catch ex As Exception
            ' In silent mode errors are dropped, so the bulk reset moves on to the next row.
            If Not silent Then
                Me.ErrorBox("Ошибка отключения пользователя", ex)
            End If
        End Try
    End Sub

    Private Sub resetAllConnectionsButton_Click(sender As Object, e As EventArgs) Handles resetAllConnectionsButton.Click
        ' Each row calls DisconnectDbUser for its host. A host shown in several rows is processed
        ' again, and the grid is refilled once after the loop.
        For Each dataRow As DataGridViewRow In connectionsDataGridView.Rows
            Dim compName As String = CStr(dataRow.Cells(0).Value)
            Dim userName As String = CStr(dataRow.Cells(1).Value)
            DisconnectDbUser(compName, userName, True)
        Next
        FillDbConnections()
    End Sub

    Private Sub detachDatabaseButton_Click(sender As Object, e As EventArgs) Handles detachDatabaseButton.Click
        ' The grid is not re-queried here, so connections opened after the last refresh are not
        ' seen.
        If connectionsDataGridView.Rows.Count <> 0 Then
            Me.WarningBox("Остались активные подключения к базе")
            Exit Sub
        End If

        ' Disposing the wait cursor restores the normal cursor, whatever the outcome.
        Using wait As WaitCursor = New WaitCursor(Me)
            Dim server As SQLServer = New SQLServerClass
            Try
                server.LoginSecure = True
                server.Connect(Environment.MachineName)

                server.DetachDB(Conf.ActiveBaseName, True)

                Me.InfoBox("База успешно отключена")

                ' Owner must be a menu form so that its list of bases can be rebuilt after the
                ' detach.
                Dim menu As menu = DirectCast(Owner, menu)
                menu.BuildBasesList()

                Close()
                menu.BringToFront()
            Catch ex As Exception
                Me.ErrorBox("Не могу отключить базую.", ex)
            Finally
                ' Runs on both success and failure, so the SQL-DMO server connection is always
                ' passed to SafeCloseSqlServer.
                SafeCloseSqlServer(server)
            End Try
        End Using
    End Sub

End Class
