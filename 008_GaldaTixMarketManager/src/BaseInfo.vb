' Shows properties of the active database in a rich text box, read through SQL-DMO over a
' Windows-authenticated connection to the local machine. Load runs the filling under a wait cursor
' and swallows every exception, so a failed connection or database lookup leaves the box empty.
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Com.SqlDmoNames
Imports GaldaTix.Utils.Forms

Public Class BaseInfo

    Private Sub BaseInfo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Using New WaitCursor(Owner)
                FillBaseInfo()
            End Using
        Catch
        End Try
    End Sub

    Private Sub FillBaseInfo()
        Using sqlServer As New Com.SqlDmoSqlServer
            With sqlServer.Value
                .LoginSecure = True
                .Connect(Environment.MachineName)
                ' The lookup is outside the inner Try, so a missing database reaches the empty
                ' Catch in Load.
                Dim db As SQLDMO.Database2 = .Databases.Item(ActiveBaseName)
                With infoRichTextBox
                    ' A failing property read appends its message after the lines already written,
                    ' so the partial list stays visible.
                    Try
                        .AppendText("База данных -- " & ActiveBaseName & vbCrLf)
                        .AppendText("Местонахождение -- " & db.PrimaryFilePath & vbCrLf)
                        .AppendText("Дата создания -- " & db.CreateDate & vbCrLf)
                        .AppendText("Owner -- " & db.Owner & vbCrLf)
                        .AppendText("Размер -- " & db.Size & vbCrLf)
                        .AppendText("Статус -- " & db.Status & vbCrLf)
                        .AppendText("Доступно Мб -- " & db.SpaceAvailableInMB & vbCrLf)
                    Catch ex As Exception
                        .AppendText(ex.Message)
                        .AppendText(vbCrLf)
                    End Try
                End With
            End With
        End Using
    End Sub

End Class
