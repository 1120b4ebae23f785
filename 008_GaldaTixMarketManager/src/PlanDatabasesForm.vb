' Lists the backup plan files (*.mbk) found in the folder of the service configuration and lets
' the user create, edit, delete, import and export them. Each grid row keeps its loaded BackupPlan
' in Tag, and the edit and delete commands read the plan back from there. Every change follows the
' same order: write or delete the file first, then notify the backup service through a short-lived
' client that InitRemoting creates and DoneRemoting disposes, then rebuild the grid with
' FillPlansGrid. Because the file is changed first, a failed service notification leaves the
' change on disk and only reports an error.
Imports GaldaTix.Utils

Public Class PlanDatabasesForm

    Public Sub New()
        InitializeComponent()

        ' Both file dialogs open in the user's Personal folder, so plans imported or exported here
        ' start outside the service's plan folder.
        Dim dir As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        planOpenFileDialog.InitialDirectory = dir
        planSaveFileDialog.InitialDirectory = dir
    End Sub

    Private Sub PlanDatabasesForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Places the form to the right of its owner, aligned with its top edge. The form must be
        ' shown with an owner, because Owner is also used for the wait cursor in FillPlansGrid.
        Location = New Point(Owner.Right, Owner.Top)
        FillPlansGrid()
    End Sub

    Private Sub planContextMenuStrip_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles planContextMenuStrip.Opening
        ' The menu's Location is in screen coordinates, so it is converted to grid coordinates
        ' before HitTest. RowIndex is -1 over headers or empty space, and the row commands are
        ' disabled there. Otherwise the row under the menu is selected, so the commands act on the
        ' row that was right-clicked.
        Dim p As Point = plansDataGridView.PointToClient(planContextMenuStrip.Location)
        Dim hitTestInfo As DataGridView.HitTestInfo = plansDataGridView.HitTest(p.X, p.Y)
        Dim available As Boolean = hitTestInfo.RowIndex >= 0
        saveAsPlanToolStripMenuItem.Enabled = available
        changePlanToolStripMenuItem.Enabled = available
        deletePlanToolStripMenuItem.Enabled = available
        If available Then
            plansDataGridView.Rows(hitTestInfo.RowIndex).Selected = True
        End If
    End Sub

    Private Sub changePlanToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles changePlanToolStripMenuItem.Click
        ChangePlan()
    End Sub

    Private Sub newPlanButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles newPlanButton.Click
        CreatePlan()
    End Sub

    Private Sub newPlanToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles newPlanToolStripMenuItem.Click
        CreatePlan()
    End Sub

    Private Sub plansDataGridView_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles plansDataGridView.CellDoubleClick
        ChangePlan()
    End Sub
    Private Sub deletePlanToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles deletePlanToolStripMenuItem.Click
        DeletePlan()
    End Sub
    Private Sub changePlanButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles changePlanButton.Click
        ChangePlan()
    End Sub

    Private Sub deletePlanButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles deletePlanButton.Click
        DeletePlan()
    End Sub

    Private Sub FillPlansGrid()
        Using New Forms.WaitCursor(Owner)
            plansDataGridView.Rows.Clear()
            ' Only the top level of the directory that holds ServiceConfig.ConfigPath is searched.
            ' The name column is the file name without its extension, and the last column is the
            ' file's creation time.
            Dim files As String() = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(Configs.MarketBackup.ServiceConfig.ConfigPath), "*.mbk", System.IO.SearchOption.TopDirectoryOnly)
            Dim row As Integer = 0
            For Each f As String In files
                Dim plan As BackupPlan
                Dim name As String = System.IO.Path.GetFileNameWithoutExtension(f)
                ' A plan that fails to load is reported and skipped, so the other plans still
                ' appear. The row counter advances only for loaded plans, which keeps the rows
                ' contiguous: with three files where the second is broken, rows 0 and 1 are
                ' filled.
                Try
                    plan = New BackupPlan(f)
                Catch ex As Exception
                    Dim msg As String = String.Format("Ошибка загрузка плана '{0}':", name)
                    Forms.ErrorBox(Me, msg, ex)
                    Continue For
                End Try
                plansDataGridView.Rows.Insert(row, _
                                              name, _
                                              plan.BaseName, _
                                              plan.BackupPath, _
                                              plan.Schedule.ToTextDescription(), _
                                              System.IO.File.GetCreationTime(f))
                ' The other methods cast Tag back to BackupPlan with DirectCast, so every row must
                ' carry one.
                plansDataGridView.Rows(row).Tag = plan
                row += 1
            Next
        End Using
    End Sub

    Private Sub CreatePlan()
        Using PlanForm As New PlanForm()
            ' Cancelling changes nothing. On OK the edited plan goes through the same
            ' save-and-notify path that imported new plans use.
            If PlanForm.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If
            AddNewPlan(PlanForm.EditPlan)
        End Using
    End Sub

    Private Sub ChangePlan()
        If plansDataGridView.SelectedRows.Count = 0 Then
            Exit Sub
        End If
        ' Only the first selected row is used.
        Dim currentPlan As BackupPlan = DirectCast(plansDataGridView.SelectedRows(0).Tag, BackupPlan)
        Using PlanForm As New PlanForm(currentPlan)
            If PlanForm.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If
            ' For a renamed plan, the new file is saved, the old file is deleted and the service
            ' is told about the rename. Otherwise the file with the same name is overwritten. In
            ' both cases no replace prompt is shown.
            If PlanForm.PlanRenamed Then
                ReplaceOtherPlan(PlanForm.EditPlan, currentPlan, False)
            Else
                ReplaceExistingPlan(PlanForm.EditPlan, False)
            End If
        End Using
    End Sub

    Private Sub DeletePlan()
        If plansDataGridView.SelectedRows.Count = 0 Then
            Exit Sub
        End If
        If Forms.AskBoxYesNo(Me, _
                             "Вы действительно хотите удалить план?") = DialogResult.No Then
            Exit Sub
        End If

        Dim plan As BackupPlan = DirectCast(plansDataGridView.SelectedRows(0).Tag, BackupPlan)
        ' The path is built from the plan's Name, placed in the service folder, with the extension
        ' changed to .mbk. If the delete fails, the error is shown, but the service is still
        ' notified and the grid is still reloaded.
        Dim filePath As String = System.IO.Path.ChangeExtension(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Configs.MarketBackup.ServiceConfig.ConfigPath), plan.Name), "mbk")
        Try
            System.IO.File.Delete(filePath)
        Catch ex As Exception
            Forms.ErrorBox(Me, _
                           "Не могу удалить план.", ex)
        End Try

        ' With False, InitRemoting shows no message when the client cannot be created, so the
        ' notification is skipped silently.
        If InitRemoting(False) Then
            Try
                marketBackupService.RemoveBackupJob(plan.Name)
            Catch ex As Exception
                Forms.ErrorBox(Me, _
                               "Не удалось сообщить службе об изменениях." + vbCrLf + _
                               "Попробуйте перезапустить службу 'Резервного копирования базы Маркета'.", ex)

            Finally
                DoneRemoting()
            End Try
        End If

        FillPlansGrid()

    End Sub


    Private Sub plansDataGridView_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles plansDataGridView.SelectionChanged
        ' Count is converted implicitly to Boolean: zero gives False and any other count gives
        ' True.
        Dim available As Boolean = plansDataGridView.SelectedRows.Count
        changePlanButton.Enabled = available
        deletePlanButton.Enabled = available
    End Sub

    ''' <summary>
    ''' Holds a client only between InitRemoting and DoneRemoting. Each notifying operation creates
    ''' a new client and disposes it in its Finally block.
    ''' </summary>
    Private marketBackupService As Remoting.MarketBackup.Client.MarketBackupService

    ''' <summary>
    ''' Returns whether the client could be created; with showException set, the failure is also
    ''' shown. Every caller here passes False.
    ''' </summary>
    Private Function InitRemoting(ByVal showException As Boolean) As Boolean
        Try
            marketBackupService = New Remoting.MarketBackup.Client.MarketBackupService()
            Return True
        Catch ex As Exception
            If showException Then
                Forms.ErrorBox(Me, _
                               "Не могу подключиться к службе 'Резервного копирования базы Маркета'" + vbCrLf + _
                               "Попробуйте перезапустить службу.", ex)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors from Dispose are ignored so that cleanup in a Finally block cannot replace the
    ''' outcome already reported.
    ''' </summary>
    Private Sub DoneRemoting()
        Try
            marketBackupService.Dispose()
        Catch
        End Try
    End Sub

    Private Sub saveAsPlanToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles saveAsPlanToolStripMenuItem.Click
        ' Relies on a selected row; the Opening handler disables this item when the menu opens
        ' away from a row.
        Dim plan As BackupPlan = DirectCast(plansDataGridView.SelectedRows(0).Tag, BackupPlan)
        Dim fileName As String = System.IO.Path.ChangeExtension(plan.Name, "mbk")
        With planSaveFileDialog
            .FileName = fileName
            If .ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Dim dir As String = System.IO.Path.GetDirectoryName(.FileName)
            Dim newFileName As String = System.IO.Path.GetFileName(.FileName)
            Dim cap As String = plan.Name
            ' Compares the suggested file name with the chosen one, ignoring case. If the user
            ' picked a different name, a copy of the plan is built under the new name without its
            ' extension. For example, "Daily.mbk" saved as "daily.MBK" keeps the original plan,
            ' while saving it as "Weekly.mbk" writes a plan named "Weekly". The service is not
            ' notified and the grid is not reloaded.
            If String.Compare(fileName, newFileName, True) <> 0 Then
                plan = New BackupPlan(System.IO.Path.GetFileNameWithoutExtension(newFileName), plan.BaseName, plan.BackupPath, plan.Schedule, plan.LogMin, plan.DeleteOldLogDays, plan.CopyBackupPath)
            End If

            Try
                plan.SaveTo(dir)
            Catch ex As Exception
                Dim msg As String = String.Format("Не могу сохранить план '{0}' в файл '{1}'.", cap, newFileName)
                Forms.ErrorBox(Me, msg, ex)
            End Try
        End With
    End Sub
    Private Sub openPlanToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles openPlanToolStripMenuItem.Click
        With planOpenFileDialog
            If .ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If
            Dim newPlan As BackupPlan
            Try
                newPlan = New BackupPlan(.FileName)
            Catch ex As Exception
                Dim msg As String = String.Format("Не могу загрузить план из файла '{0}'.", System.IO.Path.GetFileName(.FileName))
                Forms.ErrorBox(Me, msg, ex)
                Exit Sub
            End Try
            ' Scans the loaded rows. exists marks a row with the same plan name, and baseExists
            ' marks one with the same BaseName, both compared case-insensitively. replaceGrid
            ' keeps the most recent row matching the base. The loop stops early once both flags
            ' are set.
            Dim replaceGrid As DataGridViewRow = Nothing
            Dim exists, baseExists As Boolean
            With newPlan
                For Each row As DataGridViewRow In plansDataGridView.Rows
                    Dim plan As BackupPlan = DirectCast(row.Tag, BackupPlan)
                    If String.Compare(.Name, plan.Name, True) = 0 Then
                        exists = True
                    End If
                    If String.Compare(.BaseName, plan.BaseName, True) = 0 Then
                        baseExists = True
                        replaceGrid = row
                    End If
                    If exists AndAlso baseExists Then
                        Exit For
                    End If
                Next
            End With
            ' A matching name takes priority, and that plan is overwritten after confirmation.
            ' Otherwise a plan for the same base is offered for replacement. If the user declines,
            ' ReplaceOtherPlan returns False and the import is added as an extra plan beside the
            ' existing one.
            If exists Then
                ReplaceExistingPlan(newPlan, True)
            Else
                If baseExists AndAlso ReplaceOtherPlan(newPlan, DirectCast(replaceGrid.Tag(), BackupPlan), True) Then
                    Exit Sub
                End If
                AddNewPlan(newPlan)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Overwrites the plan file with the same name, then asks the service for the job of that name
    ''' and calls ChangePlan on it. A job the service does not find is reported as an error. If
    ''' saving fails, the method stops before contacting the service or reloading the grid.
    ''' </summary>
    Private Sub ReplaceExistingPlan(ByVal plan As BackupPlan, ByVal askForReplace As Boolean)
        With plan
            Dim msg As String
            If askForReplace Then
                msg = String.Format("План с названием '{0}' уже существует, заменить?", .Name)
                If Forms.AskBoxYesNo(Me, msg) = DialogResult.No Then
                    Exit Sub
                End If
            End If

            Try
                .SaveTo(System.IO.Path.GetDirectoryName(Configs.MarketBackup.ServiceConfig.ConfigPath))
            Catch ex As Exception
                Forms.ErrorBox(Me, _
                               "Не могу заменить существующий план.", ex)
                Exit Sub
            End Try

            If InitRemoting(False) Then
                Try
                    Dim bj As Remoting.MarketBackup.IBackupJob = marketBackupService.GetBackupJob(.Name)
                    If bj Is Nothing Then
                        msg = String.Format("Служба 'Резервного копирования базы Маркета' не нашла план '{0}'" + vbCrLf + _
                                            "Попробуйте перезапустить службу 'Резервного копирования базы Маркета'.", .Name)
                        Forms.ErrorBox(Me, msg)
                    Else
                        bj.ChangePlan()
                    End If
                Catch ex As Exception
                    Forms.ErrorBox(Me, _
                                   "Не удалось сообщить службе об изменениях." + vbCrLf + _
                                   "Попробуйте перезапустить службу 'Резервного копирования базы Маркета'.", ex)
                Finally
                    DoneRemoting()
                End Try
            End If

            FillPlansGrid()
        End With
    End Sub

    ''' <summary>
    ''' Saves newPlan first, then deletes currentPlan's file, then asks the service to rename the
    ''' job from the old name to the new one. It returns False only when the user declines the
    ''' prompt and True in every other case, including a failed save or delete, so the import caller
    ''' does not add the plan again. If the save succeeds but the delete fails, the new file stays
    ''' on disk and the service is not told.
    ''' </summary>
    Private Function ReplaceOtherPlan(ByVal newPlan As BackupPlan, ByVal currentPlan As BackupPlan, ByVal askForReplace As Boolean) As Boolean
        With newPlan
            Dim msg As String
            If askForReplace Then
                msg = String.Format("Для базы '{0}' уже существует план '{1}', заменить?", .BaseName, currentPlan.Name)
                If Forms.AskBoxYesNo(Me, msg) = DialogResult.No Then
                    Return False
                End If
            End If

            Try
                Dim configPath As String = System.IO.Path.GetDirectoryName(Configs.MarketBackup.ServiceConfig.ConfigPath)
                .SaveTo(configPath)
                System.IO.File.Delete(System.IO.Path.Combine(configPath, currentPlan.FileName))
            Catch ex As Exception
                msg = String.Format("Не могу заменить план '{0}' на '{1}'", currentPlan.Name, .Name)
                Forms.ErrorBox(Me, msg, ex)
                Return True
            End Try

            If InitRemoting(False) Then
                Try
                    marketBackupService.RenamePlan(currentPlan.Name, .Name)
                Catch ex As Exception
                    Forms.ErrorBox(Me, _
                                   "Не удалось сообщить службе об изменениях." + vbCrLf + _
                                   "Попробуйте перезапустить службу 'Резервного копирования базы Маркета'.", ex)
                Finally
                    DoneRemoting()
                End Try
            End If
            FillPlansGrid()
        End With
        Return True
    End Function

    ''' <summary>
    ''' Saves the plan to the service folder, then registers the job with the service by plan name.
    ''' A failed save stops before contacting the service. A failed notification still reloads the
    ''' grid, because the file already exists.
    ''' </summary>
    Private Sub AddNewPlan(ByVal newPlan As BackupPlan)
        With newPlan
            Try
                .SaveTo(System.IO.Path.GetDirectoryName(Configs.MarketBackup.ServiceConfig.ConfigPath))
            Catch ex As Exception
                Dim msg As String = String.Format("Не удалось добавить план '{0}'", .Name)
                Forms.ErrorBox(Me, msg, ex)
                Exit Sub
            End Try
            If InitRemoting(False) Then
                Try
                    marketBackupService.AddBackupJob(.Name)
                Catch ex As Exception
                    Forms.ErrorBox(Me, _
                                   "Не удалось сообщить службе об изменениях." + vbCrLf + _
                                   "Попробуйте перезапустить службу 'Резервного копирования базы Маркета'.", ex)
                Finally
                    DoneRemoting()
                End Try
            End If
            FillPlansGrid()
        End With
    End Sub
End Class
