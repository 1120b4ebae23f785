Imports GaldaTix.Utils
Imports GaldaTix.Utils.Com.SqlDmoNames
Imports GaldaTix.Utils.Forms

Public Class BaseInfo

    Private Sub BaseInfo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failure, such as connecting or a missing database, is swallowed and the form shows
        ' whatever text was appended.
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
                Dim db As SQLDMO.Database2 = .Databases.Item(ActiveBaseName)
                With infoRichTextBox
                    ' If one property read fails, the lines before it stay and the error message
                    ' is appended after them.
                    Try
                        .AppendText("База данных -- " & ActiveBaseName & Chr(13))
                        .AppendText("Местонахождение -- " & db.PrimaryFilePath & Chr(13))
                        .AppendText("Дата создания -- " & db.CreateDate & Chr(13))
                        .AppendText("Owner -- " & db.Owner & Chr(13))
                        .AppendText("Размер -- " & db.Size & Chr(13))
                        .AppendText("Статус -- " & db.Status & Chr(13))
                        .AppendText("Доступно Мб -- " & db.SpaceAvailableInMB & Chr(13))
                    Catch ex As Exception
                        .AppendText(ex.Message)
                        .AppendText(vbCrLf)
                    End Try
                End With
            End With
        End Using
    End Sub

End Class
