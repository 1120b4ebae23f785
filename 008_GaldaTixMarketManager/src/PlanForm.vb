' A Windows Forms dialog for creating or editing a database backup plan. It lists the user
' databases on the local SQL Server and loads a reference plan into the controls. On every edit it
' rebuilds a plan from the controls (EditPlan) and compares it with that reference to mark the
' form as changed and enable the confirm button. Control handlers check the shared
' inControlsUpdate flag so that values set from code do not trigger a new change check. On
' confirm, ValidPlan checks the plan, including name clashes with plan files on disk, before the
' dialog closes with OK.
Imports GaldaTix.Utils.Forms

Public Class PlanForm
    Inherits Form

    ' Системные базы SQL сервера
    Private Shared ReadOnly SystemDatabases As String() = New String() {"msdb", "master", "model", "tempdb", "ReportServer", "ReportServerTempDB"}

    ''' <summary>
    ''' Baseline that HavePlanChanges compares the edited plan against; it is never written after
    ''' construction.
    ''' </summary>
    Private referencePlan As Utils.BackupPlan
    ''' <summary>
    ''' While True, the control event handlers skip DetectChanges, so values set from code are not
    ''' treated as user edits.
    ''' </summary>
    Private inControlsUpdate As Boolean
    Private createNew As Boolean
    Private haveChanges As Boolean
    ''' <summary>
    ''' Plan names from disk, filled once by LoadPlanNames and reused for the life of the form.
    ''' </summary>
    Private cachedExistsPlanNames() As String
    ''' <summary>
    ''' Databases found on the server; ValidPlan checks the typed database name against this list.
    ''' </summary>
    Private cachedBaseNames() As String
    Private planRenamedValue As Boolean
    ''' <summary>
    ''' The last chosen copy path, kept so that unchecking and then rechecking the copy box restores
    ''' it instead of opening the browser again.
    ''' </summary>
    Private saveCopyBackupPath As String = String.Empty

    Public Sub New()

        ' Default plan for the create mode, with empty name, database and paths; the 30 and 3 sit
        ' in the positions that EditPlan fills from the log-period and delete-days spinners.
        referencePlan = New Utils.BackupPlan(String.Empty, String.Empty, String.Empty, New Utils.Schedule(New Utils.ScheduleTime(600), New Utils.ScheduleTime(0), New Utils.ScheduleTime(0), CType(255, Utils.ScheduleDayOfWeek)), 30, 3, String.Empty)

        createNew = True

        'Вызов требуется для конструктора форм Windows Forms
        InitializeComponent()

        'Добавление кода инициализации после вызова InitializeComponent()
        createOrChangeButton.Text = "Создать"

    End Sub

    <CLSCompliant(False)> _
    Public Sub New(ByVal plan As Utils.BackupPlan)

        ' A separate BackupPlan is built from the given plan to serve as the baseline.
        referencePlan = New Utils.BackupPlan(plan)

        createNew = False

        'Вызов требуется для конструктора форм Windows Forms
        InitializeComponent()

        'Добавление кода инициализации после вызова InitializeComponent()
        createOrChangeButton.Text = "Изменить"

    End Sub

    <CLSCompliant(False)> _
    Public ReadOnly Property EditPlan() As Utils.BackupPlan
        Get
            ' Built fresh from the controls on each read; a cleared option becomes 0 or an empty
            ' string, the same values LoadPlan reads as turned off.
            Return New Utils.BackupPlan( _
                                namePlanTextBox.Text _
                                , databaseNameComboBox.Text _
                                , directoryForBakTextBox.Text _
                                , planScheduleControl.Schedule _
                                , If(saveTransactionLogCheckBox.Checked, _
                                            Decimal.ToInt32(transactionLogPeriodNumericUpDown.Value), 0) _
                                            , If(deleteOldBakCheckBox.Checked, _
                                                Decimal.ToInt32(daysForRemoveOldBakNumericUpDown.Value), 0) _
                                            , If(copyBakTrnCheckBox.Checked, pathCopyBakTrnTextBox.Text, String.Empty))
        End Get
    End Property

    ''' <summary>
    ''' Set only by ValidPlan; True when the name differs from the reference other than by letter
    ''' case, so the caller can tell whether the plan was renamed.
    ''' </summary>
    Public Property PlanRenamed() As Boolean
        Get
            Return planRenamedValue
        End Get
        Private Set(ByVal value As Boolean)
            planRenamedValue = value
        End Set
    End Property

    ' Событие первоначальной загрузки формы
    Private Sub PlanForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Populating the controls raises their change events, so they are muted until one
        ' DetectChanges call at the end.
        inControlsUpdate = True
        Try

            Using New WaitCursor(Owner)

                If Not LoadDatabasesName() Then
                    inControlsUpdate = False
                    ' If the database list cannot be read, the dialog cancels itself before the
                    ' plan is shown.
                    DialogResult = Windows.Forms.DialogResult.Cancel
                    Return
                End If

                ' Must run after LoadDatabasesName, so that in edit mode the plan's database
                ' replaces the "market" preselection.
                LoadPlan()

            End Using

        Finally
            inControlsUpdate = False
        End Try

        DetectChanges()

    End Sub

    Private Function LoadDatabasesName() As Boolean

        Dim baseNames As New Generic.List(Of String)
        ' Connects to the server named after the local machine with Windows authentication
        ' (LoginSecure).
        Dim sqlServer As SQLDMO.SQLServer = New SQLDMO.SQLServerClass()
        Try

            sqlServer.LoginSecure = True
            sqlServer.Connect(Environment.MachineName, Reflection.Missing.Value, Reflection.Missing.Value)

            For Each db As SQLDMO._Database In sqlServer.Databases

                Dim dbName As String = db.Name

                ' Добавлять только пользовательские бд, которые не загружаются и не помечены как подозрительные
                If Not Array.Exists(Of String)(SystemDatabases, Function(baseName As String) String.Compare(baseName, dbName, True) = 0) AndAlso _
                   (db.Status And SQLDMO.SQLDMO_DBSTATUS_TYPE.SQLDMODBStat_Loading) <> SQLDMO.SQLDMO_DBSTATUS_TYPE.SQLDMODBStat_Loading AndAlso _
                   (db.Status And SQLDMO.SQLDMO_DBSTATUS_TYPE.SQLDMODBStat_Suspect) <> SQLDMO.SQLDMO_DBSTATUS_TYPE.SQLDMODBStat_Suspect Then

                    baseNames.Add(db.Name)
                    databaseNameComboBox.Items.Add(db.Name)

                End If

            Next

            ' Preselects a database named "market" (any casing) if the server has one.
            For Each item As String In databaseNameComboBox.Items

                If String.Compare(item, "market", True) = 0 Then

                    databaseNameComboBox.SelectedText = item
                    Exit For

                End If

            Next

            ' The database cannot be changed while editing an existing plan.
            databaseNameComboBox.Enabled = createNew

            Return True

        Catch ex As Exception

            Me.ErrorBox("Ошибка получения списка баз.", ex)
            Return False

        Finally
            ' Runs on failure too, so cachedBaseNames holds whatever was collected before the
            ' error, possibly nothing; errors while disconnecting are ignored.
            cachedBaseNames = baseNames.ToArray
            Try
                sqlServer.DisConnect()
            Catch
            Finally
                sqlServer = Nothing
            End Try
        End Try

    End Function

    Private Sub LoadPlan()

        With referencePlan

            namePlanTextBox.Text = .Name
            ' A new plan has no database yet and keeps the "market" chosen by LoadDatabasesName.
            If Not createNew Then databaseNameComboBox.Text = .BaseName
            directoryForBakTextBox.Text = .BackupPath

            planScheduleControl.Schedule = .Schedule

            ' A stored value of 0 means the option is off: the box is cleared and the spinner
            ' disabled, the reverse of how EditPlan writes 0.
            If .LogMin = 0 Then

                saveTransactionLogCheckBox.Checked = False
                transactionLogPeriodNumericUpDown.Enabled = False

            Else
                saveTransactionLogCheckBox.Checked = True
                transactionLogPeriodNumericUpDown.Enabled = True
                transactionLogPeriodNumericUpDown.Value = .LogMin

            End If

            If .DeleteOldLogDays = 0 Then

                deleteOldBakCheckBox.Checked = False
                daysForRemoveOldBakNumericUpDown.Enabled = False

            Else
                deleteOldBakCheckBox.Checked = True
                daysForRemoveOldBakNumericUpDown.Enabled = True
                daysForRemoveOldBakNumericUpDown.Value = .DeleteOldLogDays

            End If

            ' Saved so that the copy checkbox can restore this path later.
            saveCopyBackupPath = .CopyBackupPath
            pathCopyBakTrnTextBox.Text = .CopyBackupPath
            copyBakTrnCheckBox.Checked = Not String.IsNullOrEmpty(.CopyBackupPath)

        End With

    End Sub

    Private Sub DetectChanges()

        ' Must run first, because the title and button updates that follow read haveChanges.
        haveChanges = HavePlanChanges()
        UpdateFormText()
        UpdateCreateOrChangeButton()
        UpdateUpDowbNumerics()
        UpdateCopyBakTrnControls()

    End Sub

    Private Sub UpdateCopyBakTrnControls()

        inControlsUpdate = True
        ' Keeps the checkbox matching the path: for example, if the user checks the box but
        ' cancels the folder browser, the path stays empty and the box is cleared again here.
        copyBakTrnCheckBox.Checked = Not String.IsNullOrEmpty(pathCopyBakTrnTextBox.Text)
        inControlsUpdate = False

    End Sub

    Private Sub UpdateCreateOrChangeButton()
        createOrChangeButton.Enabled = haveChanges
    End Sub

    Private Sub UpdateFormText()

        ' For example, a new plan named "market" with edits gives "План - market* - Новый".
        Dim buf As New System.Text.StringBuilder
        buf.Append("План - ")
        buf.Append(namePlanTextBox.Text)
        If haveChanges Then buf.Append("*")
        If createNew Then buf.Append(" - Новый")
        Text = buf.ToString

    End Sub

    Private Sub UpdateUpDowbNumerics()
        transactionLogPeriodNumericUpDown.Enabled = saveTransactionLogCheckBox.Checked
        daysForRemoveOldBakNumericUpDown.Enabled = deleteOldBakCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Text fields are compared ignoring case, so a name change that only alters letter case does
    ''' not count as a change.
    ''' </summary>
    Private Function HavePlanChanges() As Boolean
        With EditPlan

            If String.Compare(referencePlan.Name, .Name, True) <> 0 Then Return True
            If String.Compare(referencePlan.BaseName, .BaseName, True) <> 0 Then Return True
            If String.Compare(referencePlan.BackupPath, .BackupPath, True) <> 0 Then Return True
            If referencePlan.Schedule <> .Schedule Then Return True
            If referencePlan.LogMin <> .LogMin Then Return True
            If referencePlan.DeleteOldLogDays <> .DeleteOldLogDays Then Return True
            If String.Compare(referencePlan.CopyBackupPath, .CopyBackupPath, True) <> 0 Then Return True
            Return False
        End With
    End Function

    Private Function ValidPlan() As Boolean

        ' EditPlan is read once here, and its snapshot is used for the name checks that follow.
        With EditPlan

            ' имя не пустое
            If String.IsNullOrEmpty(namePlanTextBox.Text.Trim()) Then

                ErrorBox("Название плана не может быть пустым или состоять из пробелов.")
                Return False

            End If

            ' имя не занято
            PlanRenamed = Not String.Compare(referencePlan.Name, .Name, True) = 0
            ' The name is checked against existing plan files only for a new plan or a real
            ' rename; otherwise an unchanged plan would clash with its own file.
            If (createNew OrElse PlanRenamed) AndAlso PlanNameExsists(.Name) Then

                Dim buf As String = String.Format("План с названием '{0}' уже существует.", .Name)
                ErrorBox(buf)
                namePlanTextBox.Focus()
                Return False

            End If

            ' существует путь сохранения резервных копий
            If String.IsNullOrEmpty(directoryForBakTextBox.Text.Trim) Then

                ErrorBox("Не указана директория для сохранения.")
                directoryForBakTextBox.Focus()
                Return False

            End If

            ' существует база данных на сервере
            Dim baseName As String = databaseNameComboBox.Text.Trim
            ' The user can keep a database missing from the server list by answering Yes.
            If Not Array.Exists(Of String)(cachedBaseNames, Function(bn As String) String.Compare(bn, baseName, True) = 0) Then

                Dim buf As String = String.Format("Базы Маркета с именем '{0}' не существует. Продолжить?", baseName)
                If AskBoxYesNo(buf) = Windows.Forms.DialogResult.No Then

                    databaseNameComboBox.Focus()
                    Return False

                End If

            End If

            ' есть логи с очисткой
            If Not deleteOldBakCheckBox.Checked Then

                If Me.AskBoxYesNo( _
                        "В сохраняемом плане не предусмотрено удаление старых резервных файлов," & Chr(13) & Chr(10) & _
                        "что может привести к переполнению жёсткого диска. Рекомендуем указать срок удаления копий." & Chr(13) & Chr(10) & _
                        "Указать срок удаления копий?") = Windows.Forms.DialogResult.Yes Then

                    ' Answering Yes turns deletion on with 3 days and returns False, so the user
                    ' can check the value and press the button again; the flag stops the checkbox
                    ' handler from reacting to this change.
                    inControlsUpdate = True
                    deleteOldBakCheckBox.Checked = True
                    daysForRemoveOldBakNumericUpDown.Enabled = True
                    daysForRemoveOldBakNumericUpDown.Value = 3
                    inControlsUpdate = False

                    daysForRemoveOldBakNumericUpDown.Focus()

                    Return False

                End If

            End If

            ' Reached when every check passes or the user chose to go on despite a warning.
            Return True

        End With

    End Function

    Private Function PlanNameExsists(ByVal planName As String) As Boolean

        LoadPlanNames()
        Return Array.Exists(Of String)(cachedExistsPlanNames, Function(pn As String) String.Compare(pn, planName, True) = 0)

    End Function

    Private Sub LoadPlanNames()

        ' The list of plan files is read only once; plans saved by other means while the form is
        ' open are not seen.
        If cachedExistsPlanNames Is Nothing Then

            Dim items As Generic.List(Of String) = New Generic.List(Of String)()
            ' Plan names are the file names, without extension, of the plan files in the directory
            ' that holds the service config.
            Dim filesPath() As String = Utils.BackupPlan.GetPlansFileName(IO.Path.GetDirectoryName(Configs.MarketBackup.ServiceConfig.ConfigPath))
            For Each filePath As String In filesPath

                items.Add(IO.Path.GetFileNameWithoutExtension(filePath))

            Next

            cachedExistsPlanNames = items.ToArray

        End If

    End Sub

    Private Function GeneratePlanName() As String

        Dim baseName As String = databaseNameComboBox.Text.Trim

        ' The database name is used as the plan name when it is free; otherwise numbers are
        ' appended, for example "market1", then "market2", up to "market100".
        If Not PlanNameExsists(baseName) Then Return baseName

        For i As Integer = 1 To 100

            Dim planName As String = String.Format("{0}{1}", baseName, i)
            If Not PlanNameExsists(planName) Then Return planName

        Next

        ' If all 101 candidates are taken, the empty result leaves the name box unchanged.
        Return String.Empty

    End Function


    Private Sub namePlanTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles namePlanTextBox.Validated

        If Not inControlsUpdate Then DetectChanges()

    End Sub

    Private Sub databaseNameComboBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles databaseNameComboBox.Validated

        If inControlsUpdate Then Return

        ' Fills in a plan name only when a database is chosen and the name box is still empty.
        If Not String.IsNullOrEmpty(databaseNameComboBox.Text.Trim) Then

            Dim planName As String = namePlanTextBox.Text.Trim
            If String.IsNullOrEmpty(planName) Then

                planName = GeneratePlanName()
                If Not String.IsNullOrEmpty(planName) Then

                    inControlsUpdate = True
                    namePlanTextBox.Text = planName
                    inControlsUpdate = False

                End If

            End If

        End If

        DetectChanges()

    End Sub

    Private Sub browseDirectoryForBakButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles browseDirectoryForBakButton.Click

        ' Starts at a fixed archive folder when no directory has been entered yet.
        backupPathFolderBrowserDialog.SelectedPath = If(String.IsNullOrEmpty(directoryForBakTextBox.Text), "c:\market\archive\", directoryForBakTextBox.Text)
        If backupPathFolderBrowserDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then

            directoryForBakTextBox.Text = backupPathFolderBrowserDialog.SelectedPath
            DetectChanges()

        End If

    End Sub

    Private Sub browseDirectoryForCopyBakTrnButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles browseDirectoryForCopyBakTrnButton.Click
        ShowBrowseDirectoryForCopyBakTrn()
    End Sub

    Private Sub planScheduleControl_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles planScheduleControl.Validated

        If Not inControlsUpdate Then DetectChanges()

    End Sub

    Private Sub saveTransactionLogCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles saveTransactionLogCheckBox.CheckedChanged

        If Not inControlsUpdate Then DetectChanges()

    End Sub

    Private Sub transactionLogPeriodNumericUpDown_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles transactionLogPeriodNumericUpDown.Validated

        If Not inControlsUpdate Then DetectChanges()

    End Sub

    Private Sub deleteOldBakCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles deleteOldBakCheckBox.CheckedChanged

        If Not inControlsUpdate Then DetectChanges()

    End Sub

    Private Sub daysForRemoveOldBakNumericUpDown_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles daysForRemoveOldBakNumericUpDown.Validated

        If Not inControlsUpdate Then DetectChanges()

    End Sub

    Private Sub createOrChangeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles createOrChangeButton.Click

        If Not ValidPlan() Then Return

        Dim askString As String = String.Format("{0} план?", If(createNew, "Создать", "Изменить"))
        ' Any answer other than No accepts the plan and closes the dialog with OK.
        If AskBoxYesNo(askString) <> Windows.Forms.DialogResult.No Then

            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        End If

    End Sub

    Private Sub cancelEditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelEditButton.Click

        ' Asks for confirmation only when there are unsaved edits; otherwise the dialog cancels at
        ' once.
        If haveChanges Then

            Dim askString As String = String.Format("Отменить {0} плана?", If(createNew, "создание", "изменение"))
            If AskBoxYesNo(askString) = Windows.Forms.DialogResult.No Then Return

        End If

        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub namePlanTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles namePlanTextBox.Validating

        If inControlsUpdate Then Return

        ' Trims the name before Validated runs, so that the change check and the title use the
        ' trimmed text.
        Dim value As String = namePlanTextBox.Text.Trim
        inControlsUpdate = True
        namePlanTextBox.Text = value
        inControlsUpdate = False

    End Sub

    Private Sub copyBakTrnCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles copyBakTrnCheckBox.CheckedChanged

        If inControlsUpdate Then Return

        If copyBakTrnCheckBox.Checked Then

            ' With no remembered path the folder browser opens; otherwise the last chosen path is
            ' restored.
            If String.IsNullOrEmpty(saveCopyBackupPath) Then

                ShowBrowseDirectoryForCopyBakTrn()

            Else

                pathCopyBakTrnTextBox.Text = saveCopyBackupPath

            End If

        Else

            ' Clearing the path makes EditPlan report no copy path; saveCopyBackupPath keeps the
            ' old value for later.
            pathCopyBakTrnTextBox.Text = String.Empty

        End If

        DetectChanges()

    End Sub

    Private Sub ShowBrowseDirectoryForCopyBakTrn()

        backupPathFolderBrowserDialog.SelectedPath = saveCopyBackupPath
        If backupPathFolderBrowserDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then

            ' The path is remembered and shown only when the user confirms the dialog; cancelling
            ' leaves both unchanged.
            saveCopyBackupPath = backupPathFolderBrowserDialog.SelectedPath
            pathCopyBakTrnTextBox.Text = saveCopyBackupPath
            DetectChanges()

        End If

    End Sub

End Class
