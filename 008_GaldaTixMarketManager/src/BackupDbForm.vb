' Makes a full SQL Server backup of the active database to a file the user picks, through SQL-DMO.
' It then either offers to copy the file to removable media or just reports success. On load, the
' target path is built from the backup folder and a name stamped with the current time. The backup
' folder comes from a plan that matches the active base, or else from a fixed drive that holds
' market\archive. The removable-media checkbox is read from a per-user registry key that stays
' open for the form's lifetime, is written back on each change and is closed on FormClosed.
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Com
Imports GaldaTix.Utils.Forms
Imports Microsoft.Win32
Imports System.IO
Imports GaldaTix.Configs

''' <summary>
''' Вид для сохранения базы
''' </summary>
''' <remarks>
''' Реализует:
''' - создание резервной копии на жестком диске
''' и
''' - предложение сохранить резервную копию на съемный носитель (гибкий диск, CD..) 
''' </remarks>
Public Class BackupDbForm
    Private Sub BackupDbForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetupDefaultBakFileName()
        ' Checked is set before the key is opened, so any CheckedChanged this raises finds
        ' galdaTixKey Nothing and writes nothing to the registry.
        cbxSaveToRemovable.Checked = True
        Try
            ' The key is opened writable so cbxSaveToRemovable_CheckedChanged can later store the
            ' user's choice in it.
            galdaTixKey = Registry.CurrentUser.OpenSubKey(GaldaTixKeyName, True)
            ' A missing key leaves galdaTixKey as Nothing, so GetValue throws and the checkbox
            ' stays checked. An absent value converts to 0, which also keeps it checked.
            If CInt(galdaTixKey.GetValue(DontSaveBakFileToRemovable)) <> 0 Then _
             cbxSaveToRemovable.Checked = False
        Catch
        End Try
    End Sub

    Private Sub BackupDbForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The key may never have been opened, so it is closed only when present.
        If galdaTixKey IsNot Nothing Then
            galdaTixKey.Close()
            galdaTixKey = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Установка полного пути к резервной копии по умолчанию
    ''' </summary>
    Private Sub SetupDefaultBakFileName()
        Dim backupPath As String = GetDefaultBackupPath()
        txtBakFileName.Text = Path.Combine(backupPath, GetDefaultBakFileName())
    End Sub

    ''' <summary>
    ''' Возвращает путь, в который по умолчанию делаем резервную копию
    ''' </summary>
    ''' <returns>Путь, в который по умолчанию делаем резервную копию</returns>
    ''' <remarks>
    ''' Берет путь из файла с аналогичным именем, находящегося в том же каталоге, что и
    ''' config-файл сервиса MarketBackup, отвечающего за резервное копирование базы данных
    ''' </remarks>
    Private Shared Function GetDefaultBackupPath() As String
        Try
            ' The first plan whose BaseName equals ActiveBaseName, ignoring case, supplies the
            ' path. A plan file that fails to load is skipped, and an IOException while listing
            ' plans falls through to the drive scan.
            Dim files() As String = BackupPlan.GetPlansFileName(Path.GetDirectoryName((MarketBackup.ServiceConfig.ConfigPath)))
            For Each fileName As String In files
                Try
                    Dim plan As New BackupPlan(fileName)
                    If String.Compare(ActiveBaseName, plan.BaseName, True) = 0 Then Return plan.BackupPath
                Catch
                End Try
            Next
        Catch ex As System.IO.IOException
        End Try

        ' Drives are tried in the order GetDrives returns them, skipping those that are not fixed
        ' or not ready. The first whose root holds market\archive, such as C:\market\archive,
        ' wins. With no match the empty string makes Path.Combine yield the bare file name.
        For Each drive As DriveInfo In DriveInfo.GetDrives()
            Try
                If Not drive.DriveType = DriveType.Fixed OrElse Not drive.IsReady Then Continue For
                Dim bacupPath As String = Path.Combine(drive.RootDirectory.FullName, "market\archive")
                If Directory.Exists(bacupPath) Then
                    Return bacupPath
                End If
            Catch
            End Try
        Next
        Return String.Empty
    End Function

    Private Shared Function GetDefaultBakFileName() As String
        ' A base named Shop gives shop_db_ followed by twelve digits of year, month, day, hour and
        ' minute, then .BAK. Two backups in the same minute share the name, so the second deletes
        ' the first.
        Return ActiveBaseName.ToLower _
         & "_db_" & Format(Date.Now, "yyyyMMddHHmm") & ".BAK"
    End Function


    Private Sub btnBakFileNameBrowse_Click(ByVal snder As Object, ByVal e As System.EventArgs) Handles btnBakFileNameBrowse.Click
        ' The dialog starts from the current text, or from a fresh default name when the box is
        ' empty.
        If String.IsNullOrEmpty(txtBakFileName.Text) Then
            sfdBakFileName.FileName = GetDefaultBakFileName()
        Else : sfdBakFileName.FileName = txtBakFileName.Text
        End If
        If sfdBakFileName.ShowDialog() = DialogResult.OK Then
            txtBakFileName.Text = sfdBakFileName.FileName
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub


    ''' <summary>
    ''' Assigned for each backup so that PercentComplete, raised while SQLBackup runs, moves the
    ''' progress bar.
    ''' </summary>
    Private WithEvents BackupEvent As SQLDMO.Backup

    ''' <summary>
    ''' Сохранение базы
    ''' </summary>
    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDone.Click
        ' An empty path does nothing. DeleteFile shows its own error and returns False, so the
        ' backup runs only when no file is left at the target path.
        If Not String.IsNullOrEmpty(txtBakFileName.Text) AndAlso DeleteFile(txtBakFileName.Text) Then
            prbBak.Visible = True
            Dim server As New SQLDMO.SQLServer
            ' Uses Windows authentication against the instance reached by the local machine name.
            server.LoginSecure = True

            Dim newBackup As SQLDMO.Backup
            Try
                server.Connect(Environment.MachineName)
                newBackup = New SQLDMO.Backup
                newBackup.Database = ActiveBaseName
                newBackup.Action = SQLDMO.SQLDMO_BACKUP_TYPE.SQLDMOBackup_Database
                ' SQL-DMO takes backup files as a list of bracketed paths; here the list holds
                ' exactly one.
                newBackup.Files = "[" & txtBakFileName.Text & "]"
                BackupEvent = newBackup

                newBackup.SQLBackup(server)
                Dim message As String = _
                  "Сохранение базы " & ActiveBaseName & " на жесткий диск завершено"
                If cbxSaveToRemovable.Checked Then
                    Using f As New SaveBackupForm(message, txtBakFileName.Text)
                        f.ShowDialog(Me)
                    End Using
                Else
                    Me.InfoBox(message)
                End If
                ' The form closes only after success. On an error it stays open for another try,
                ' while Finally still hides the bar and releases the server.
                Close()
            Catch ex As Exception
                Me.ErrorBox("Ошибка сохранения базы", ex)
            Finally
                prbBak.Visible = False
                SafeCloseSqlServer(server)
            End Try
        End If
    End Sub

    Private Sub BackupEvent_PercentComplete(ByVal Message As String, ByVal Percent As Integer) Handles BackupEvent.PercentComplete
        prbBak.Value = Percent
    End Sub

#Region "Удаление файла резервной копии"

    Private Const GaldaTixKeyName As String = "software\galdatix\Market Manager"
    Private Const DontSaveBakFileToRemovable As String = "DontSaveBakFileToRemovable"
    Private galdaTixKey As RegistryKey


    Private Sub cbxSaveToRemovable_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxSaveToRemovable.CheckedChanged
        If galdaTixKey IsNot Nothing Then
            Try
                ' CInt of a VB Boolean gives -1 for True, so unchecked stores -1 and checked
                ' stores 0. Load treats any nonzero value as unchecked.
                galdaTixKey.SetValue(DontSaveBakFileToRemovable, CInt(Not cbxSaveToRemovable.Checked))
            Catch

            End Try
        End If
    End Sub


    Public Function DeleteFile(ByVal fileName As String) As Boolean
        ' A missing file counts as success, so a new target path passes straight through.
        If Not File.Exists(fileName) Then Return True
        Try
            File.Delete(fileName)
            Return True
        Catch ex As Exception
            Dim message As String = String.Format("Не могу удалить старый файл резервной копии:" & vbCrLf & " {0}" & vbCrLf & "{1}", fileName, ex.Message)
            Me.ErrorBox(message)
            Return False
        End Try
    End Function
#End Region

End Class
