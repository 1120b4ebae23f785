' Script window that loads and saves query text in code page 1251. It runs the query against the
' active database on this machine's SQL Server through SQL-DMO with Windows login, and lists the
' results as tab-separated lines. After a successful query it runs one fixed command on the same
' connection. Both the error path and the normal path close the connection through
' SafeCloseSqlServer.
Imports System.IO
Imports System.Text

Imports GaldaTix.Utils.Forms
Imports System.ComponentModel
Imports SQLDMO


Public Class script

    Private Sub Load_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Loads.Click
        OpenFileDialog1.ShowDialog()
    End Sub

    Private Sub execute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles execute.Click

        Me.UseWaitCursor = True

        Dim sql As New SQLServer
        ' Integrated login passes no credentials, and the server name is the local machine name.
        sql.LoginSecure = True

        Try

            sql.Connect(Environment.MachineName)

            Dim queryRes As SQLDMO.QueryResults

            queryRes = sql.Databases(Conf.ActiveBaseName).ExecuteWithResults(Me.querytext.Text)

            ' With no rows, the results pane is collapsed and the editor is stretched over the
            ' space the list used.
            If queryRes.Rows = 0 Then
                Me.SplitContainer1.Panel2Collapsed = True

                Me.querytext.Height = queryResults.Top + queryResults.Height - querytext.Top
            Else
                Dim i As Integer
                Dim j As Integer
                Dim res As String = ""

                Me.SplitContainer1.Panel2Collapsed = False

                Me.querytext.Height = queryResults.Top - querytext.Top - 5

                Me.queryResults.Items.Clear()

                ' SQL-DMO indexes columns and rows from 1. The first list entry is a header, with
                ' each name followed by a tab; for example, columns Id and Name give
                ' "Id<tab>Name<tab>".
                For j = 1 To queryRes.Columns
                    res = res + queryRes.ColumnName(j) + Chr(9)
                Next
                Me.queryResults.Items.Add(res)


                For i = 1 To queryRes.Rows
                    res = ""
                    For j = 1 To queryRes.Columns
                        res = res + queryRes.GetColumnString(i, j) + Chr(9)
                    Next
                    Me.queryResults.Items.Add(res)
                Next
            End If
        Catch ex As Exception
            ' The connection is closed here because Return skips the second Try and its Finally.
            Me.UseWaitCursor = False
            SafeCloseSqlServer(sql)

            Me.ErrorBox("Ошибка выполнения скрипта", ex)
            Return
        End Try

        Try


            Me.UseWaitCursor = False

            ' This runs only after the query succeeded. If it fails, Finally still closes the
            ' connection, and the message uses the same title as a query failure.
            sql.Databases(Conf.ActiveBaseName).ExecuteImmediate("Предоставление_прав_для_новых_объектов")

        Catch ex As Exception
            Me.ErrorBox("Ошибка выполнения скрипта", ex)
            Return
        Finally
            SafeCloseSqlServer(sql)
        End Try

        Me.UseWaitCursor = False

        Me.InfoBox("Скрипт успешно выполнен")

    End Sub

    Private Sub script_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        Try
            ' Reading and saving both use code page 1251, so a loaded script saves back in the
            ' same encoding.
            Me.querytext.Text = File.ReadAllText(OpenFileDialog1.FileName, Encoding.GetEncoding(1251))

        Catch ex As Exception
            Me.ErrorBox("Ошибка загрузки скрипта", ex)
        End Try
    End Sub

    Private Sub Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Save.Click
        SaveFileDialog1.ShowDialog()
    End Sub

    Private Sub SaveFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        ' An empty editor writes no file, and the dialog still closes with no message.
        If Me.querytext.Text.Length = 0 Then Return
        Try
            File.WriteAllText(SaveFileDialog1.FileName, Me.querytext.Text, Encoding.GetEncoding(1251))

        Catch ex As Exception
            Me.ErrorBox("Ошибка записи скрипта", ex)
        End Try
    End Sub
End Class
