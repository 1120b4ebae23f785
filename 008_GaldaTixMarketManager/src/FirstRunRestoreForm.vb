' Lets an administrator find SQL Server backup files under chosen folders and restore each full
' backup together with the chain of transaction-log backups that follows it. A search runs on
' bwBakFileSearch and collects *.bak paths. FillGrid then reads each file's header, sorts the full
' backups and places each one's log backups, linked by LSN, under it in grvFoundBases. A row's Tag
' is -1 for a full-backup row and otherwise the index of its full backup in the sorted list; the
' cell handlers use it to keep a group's check marks, database name and target paths in step.
' Restore runs on bwRestoreBakFiles through SQL-DMO, group by group, then rebuilds database users.
' _isGridUserChange mutes the cell handlers while code writes cells, and two busy flags make
' closing ask whether to cancel a running job.
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.ComponentModel
Imports GaldaTix.Utils.Forms

Public Class FirstRunRestoreForm

    '-----------------------------------------------------------------------------
#Region "Вспомогательные константы"

    ''' <summary>
    ''' Column indexes into grvFoundBases; they must match the designer's column order. COL_RESTORED
    ''' holds a status image (checkImages 0 = not yet restored, 1 = restored), COL_RESTORE the
    ''' user's check box and COL_TYPE an image from fileTypeImages (0 = full backup, 1 = log
    ''' backup).
    ''' </summary>
    Private Const COL_RESTORED As Integer = 0
    Private Const COL_RESTORE As Integer = 1
    Private Const COL_TYPE As Integer = 2
    Private Const COL_DBNAME As Integer = 3
    Private Const COL_DATETIME As Integer = 4
    Private Const COL_FILENAME As Integer = 5
    Private Const COL_SIZE As Integer = 6
    Private Const COL_FIRSTLSN As Integer = 7
    Private Const COL_LASTLSN As Integer = 8
    Private Const COL_DATAFILE As Integer = 9
    Private Const COL_TRANSACTIONFILE As Integer = 10

    ''' <summary>
    ''' A left click in the non-client area, with HTCLOSE as hit-test code, means the caption's
    ''' close button was pressed; WndProc intercepts this pair.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCLOSE As Integer = 20

#End Region

    '-----------------------------------------------------------------------------
#Region "Переменные"

    ''' <summary>
    ''' Open only while RestoreBakFilesFromGrid runs, which connects it and closes it in its
    ''' Finally; GetDBDataFiles, RestoreFile and RenewUsersList rely on it being connected.
    ''' </summary>
    Private _oSqlServer As SQLDMO.SQLServer
    ''' <summary>
    ''' Status texts indexed 0 = searching, 1 = building the list, 2 = restoring.
    ''' </summary>
    Private _statusMessages() As String = {"Поиск резервных копий", _
                                           "Построение списка", _
                                           "Восстановление"}
    ''' <summary>
    ''' True when cell changes come from the user. Code sets it to False before writing cells
    ''' itself, so CellValueChanged ignores those writes instead of propagating them across a group.
    ''' </summary>
    Private _isGridUserChange As Boolean
    ''' <summary>
    ''' True only while BackgroundBakFileSearch runs; IsCanBreakBackgroundProcess reads it to choose
    ''' the search-cancel prompt.
    ''' </summary>
    Private _isSearchProgressBackground As Boolean = False
    ''' <summary>
    ''' Used bytes summed over the distinct drives being searched; it is the denominator for the
    ''' first third of the progress bar.
    ''' </summary>
    Private _searchProgressTotalSize As ULong
    ''' <summary>
    ''' Bytes of .bak files found so far; divided by _searchProgressTotalSize to give progress from
    ''' 0 to 33.
    ''' </summary>
    Private _searchProgressSize As ULong
    ''' <summary>
    ''' True while the restore worker runs; RestoreBakEnableDisableControls sets and clears it.
    ''' </summary>
    Private _isRestoreProgressBackground As Boolean = False
    ''' <summary>
    ''' Grid row of the file being restored. RestoreBakGroup advances it once per restored file, and
    ''' RestoreFile reads the target paths from this row.
    ''' </summary>
    Private _restoreProgressOffset As Integer
    ''' <summary>
    ''' One row's share of the progress bar, 100 divided by the row count; PercentComplete scales it
    ''' by the percentage SQL-DMO reports for the current file.
    ''' </summary>
    Private _restoreProgressSmallStep As Single
    ''' <summary>
    ''' Declared WithEvents so PercentComplete from SQL-DMO drives the bar; RestoreBakGroup creates
    ''' a new object for each group and drops it afterwards.
    ''' </summary>
    Private WithEvents _oRestore As SQLDMO.Restore
    ''' <summary>
    ''' Parsed .trn headers keyed by directory path, so a folder shared by several full backups is
    ''' scanned once. Entries persist for the life of the form, including across later searches.
    ''' </summary>
    Private _cacheTrnFiles As New Dictionary(Of String, List(Of BakFileInfo))

#End Region

    '-----------------------------------------------------------------------------
#Region "Import Dll"

    ''' <summary>
    ''' Win32 call that fills total and free byte counts for the volume holding the path;
    ''' GetDiskSize ignores its return value, so on failure the outputs stay zero.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetDiskFreeSpaceEx(ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailable As ULong, ByRef lpTotalNumberOfBytes As ULong, ByRef lpTotalNumberOfFreeBytes As ULong) As Integer
    End Function

#End Region

    '-----------------------------------------------------------------------------
#Region "Обработка действий пользователя"

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' The checked folder paths are captured here and handed to the worker as its argument, so
        ' the worker never has to read the tree control itself.
        Dim checkedNodes As IList(Of String) = trvFoldersChoose.CheckedNodes

        If (trvFoldersChoose.CheckedNodes.Count = 0) Then
            FormExtension.WarningBox(Me, "Не выбраны директории для поиска")
            Return
        End If

        ' Restore stays disabled until FillGrid has rebuilt the list; the grid is cleared so a
        ' cancelled or failed search leaves it empty.
        btnRestore.Enabled = False
        grvFoundBases.Rows.Clear()
        grvFoundBases.Refresh()
        SetStatus(_statusMessages(0))
        SetProgressValue(0)
        SetProgressVisibility(True)
        SearchBakEnableDisableControls(False)
        ' From here control passes to _backgroundBakFileSearch_DoWork on a worker thread and comes
        ' back in _backgroundBakFileSearch_RunWorkerCompleted.
        bwBakFileSearch.RunWorkerAsync(checkedNodes)
    End Sub

    ''' <summary>
    ''' Restore starts only if the grid has rows and at least one of them is checked; status,
    ''' progress and the server connection are set up by RestoreBakFilesFromGrid on the worker
    ''' thread.
    ''' </summary>
    Private Sub btnRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestore.Click
        If (grvFoundBases.Rows.Count = 0) Then
            FormExtension.WarningBox(Me, "Список резервных копий пуст")
            Return
        End If

        Dim i As Integer
        Dim isCheckedFileExisted As Boolean = False

        For i = 0 To grvFoundBases.Rows.Count - 1
            If grvFoundBases.Item(COL_RESTORE, i).Value = True Then
                isCheckedFileExisted = True
                Exit For
            End If
        Next

        If (Not isCheckedFileExisted) Then
            FormExtension.WarningBox(Me, "Не отмечен ни один файл с резервной копией базы данных")
            Return
        End If

        bwRestoreBakFiles.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' While a job runs, this button reads as Cancel: IsCanBreakBackgroundProcess then offers to
    ''' cancel and returns False, so the form stays open.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        If (IsCanBreakBackgroundProcess()) Then
            DialogResult = Windows.Forms.DialogResult.OK
            Close()
        End If

    End Sub

    ''' <summary>
    ''' A press on the caption's close button goes straight to Close and is not passed to the base
    ''' procedure, so closing always goes through FormClosing and its busy check.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If (m.Msg = WM_NCLBUTTONDOWN And m.WParam = New IntPtr(HTCLOSE)) Then
            Close()
            Return
        End If

        MyBase.WndProc(m)
    End Sub

#End Region

    '-----------------------------------------------------------------------------
#Region "Обработка событий окна"

    ''' <summary>
    ''' Closing is refused while a job runs. If the user agrees to cancel, the worker stops at its
    ''' next CancellationPending check, and the user has to close again afterwards.
    ''' </summary>
    Private Sub FirstRunRestoreForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If (Not IsCanBreakBackgroundProcess()) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Connects with Windows authentication to the default instance on this machine only to check
    ''' sysadmin membership. It closes the form on failure or when the account is not sysadmin. The
    ''' Finally releases the connection on every path, including the early Returns.
    ''' </summary>
    Private Sub FirstRunRestoreForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oSqlServer As New SQLDMO.SQLServer

        Try
            With oSqlServer
                Try
                    .LoginSecure = True
                    .Connect(System.Environment.MachineName)
                Catch exInner As Exception
                    FormExtension.ErrorBox(Me, "Не удалось подключится к SQL серверу", exInner)
                    Close()
                    Return
                End Try

                If (Not .Issysadmin) Then
                    FormExtension.WarningBox(Me, "Восстановление разрешено только администраторам.")
                    Close()
                    Return
                End If
            End With
        Finally
            Utils.SafeCloseSqlServer(oSqlServer)
        End Try

        ' Grid handlers become active only after the checks pass; the grid is still empty at this
        ' point.
        _isGridUserChange = True
    End Sub

    ''' <summary>
    ''' The Yes/No answer is returned to the caller as DialogResult: Yes (run restore again at next
    ''' start) gives Cancel, No gives OK. This replaces the OK that btnExit_Click set.
    ''' </summary>
    Private Sub FirstRunRestoreForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim messageBoxResult As DialogResult

        messageBoxResult = MessageBox.Show("Запустить процесс восстановления при следующем запуске?", " ", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If (messageBoxResult = Windows.Forms.DialogResult.Yes) Then
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Propagation runs with _isGridUserChange False, so the cell writes made by
    ''' UpdateRestoreColumn and UpdateTextColumnItems raise CellValueChanged again but are ignored.
    ''' Any user edit clears all "restored" marks first.
    ''' </summary>
    Private Sub grvFoundBases_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grvFoundBases.CellValueChanged
        Dim dataFile, trnFile As String

        If (_isGridUserChange) Then
            _isGridUserChange = False

            ClearRestoredColumns()

            Select Case e.ColumnIndex
                Case COL_RESTORE
                    UpdateRestoreColumn(e.ColumnIndex, e.RowIndex)
                Case COL_DBNAME, COL_DATAFILE, COL_TRANSACTIONFILE
                    UpdateTextColumnItems(e.ColumnIndex, e.RowIndex)
            End Select

            _isGridUserChange = True

            ' The flag is already True again, so the two path writes below re-enter this handler
            ' as user changes to COL_DATAFILE and COL_TRANSACTIONFILE. Each is then spread across
            ' the group. Example: renaming the database in a full-backup row rebuilds its file
            ' names in the same folders and copies them to the checked log rows under it.
            If (e.ColumnIndex = COL_DBNAME) Then
                Dim baseName As String = CStr(grvFoundBases.Item(COL_DBNAME, e.RowIndex).Value)
                With grvFoundBases.Item(COL_DATAFILE, e.RowIndex)
                    dataFile = CStr(.Value)
                    .Value = Utils.MakeDBFileName(baseName, Utils.GetParentDirectoryFrom(dataFile), True)
                End With
                With grvFoundBases.Item(COL_TRANSACTIONFILE, e.RowIndex)
                    trnFile = CStr(.Value)
                    .Value = Utils.MakeDBFileName(baseName, Utils.GetParentDirectoryFrom(trnFile), False)
                End With
            End If

        End If
    End Sub

    ''' <summary>
    ''' Commits a check-box click at once, so CellValueChanged fires on the click rather than when
    ''' the cell loses focus.
    ''' </summary>
    Private Sub grvFoundBases_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grvFoundBases.CurrentCellDirtyStateChanged
        If (grvFoundBases.IsCurrentCellDirty And grvFoundBases.CurrentCell.ColumnIndex = COL_RESTORE) Then
            grvFoundBases.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Path cells are never text-edited: a folder dialog replaces the editor, and e.Cancel is
    ''' always set. Both the data and the log path are rebuilt from the row's database name in the
    ''' chosen folder, so picking a folder for either column moves both files.
    ''' </summary>
    Private Sub grvFoundBases_CellBeginEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles grvFoundBases.CellBeginEdit
        If (e.ColumnIndex = COL_DATAFILE Or e.ColumnIndex = COL_TRANSACTIONFILE) Then
            Dim currentFilePath As String = CStr(grvFoundBases.Item(e.ColumnIndex, e.RowIndex).Value)
            Dim folderDialog As New FolderBrowserDialog
            With folderDialog
                .RootFolder = Environment.SpecialFolder.MyComputer
                ' The dialog starts in the folder of the current path, so the cell must already
                ' hold a path with a directory part.
                .SelectedPath = New FileInfo(currentFilePath).Directory.FullName
                If (e.ColumnIndex = COL_DATAFILE) Then
                    .Description = "Выберите расположение файла данных"
                Else
                    .Description = "Выберите расположение файла транзакций"
                End If

                If Utils.MTAShowFolderBrowserDialog(folderDialog, Me) = Windows.Forms.DialogResult.OK Then
                    Dim bakFileName As String = CStr(grvFoundBases.Item(COL_DBNAME, e.RowIndex).Value)
                    Dim dataFile As String = Utils.MakeDBFileName(bakFileName, .SelectedPath, True)
                    Dim transactionFile As String = Utils.MakeDBFileName(bakFileName, .SelectedPath, False)
                    Dim selectedFile As String
                    If (e.ColumnIndex = COL_DATAFILE) Then
                        selectedFile = dataFile
                    Else
                        selectedFile = transactionFile
                    End If

                    ' Cells are written only when the path changed (compared case-insensitively);
                    ' each write raises CellValueChanged, which copies the new path across the
                    ' group.
                    If (String.Compare(CStr(grvFoundBases.Item(e.ColumnIndex, e.RowIndex).Value), selectedFile, True) <> 0) Then

                        grvFoundBases.Item(COL_DATAFILE, e.RowIndex).Value = dataFile
                        grvFoundBases.Item(COL_TRANSACTIONFILE, e.RowIndex).Value = transactionFile
                    End If
                End If

            End With

            e.Cancel = True
        End If
    End Sub

#End Region

    '-----------------------------------------------------------------------------
#Region "Обработка _oRestore"

    ''' <summary>
    ''' Overall percent is the share of rows already done plus this row's share scaled by the file's
    ''' percent. Example: 10 rows, offset 3, step 10, Percent 50 gives 3*100\10 = 30 plus 10*50/100
    ''' = 5, so 35.
    ''' </summary>
    Private Sub _oRestore_PercentComplete(ByVal Message As String, ByVal Percent As Integer) Handles _oRestore.PercentComplete
        SetProgressValue(CInt(_restoreProgressOffset * 100 \ grvFoundBases.Rows.Count + _restoreProgressSmallStep * Percent / 100.0))
    End Sub

#End Region

    '-----------------------------------------------------------------------------
#Region "Блок функций для явного вызова кроме GUI-thread"

    ''' <summary>
    ''' Each helper below checks InvokeRequired and, when called off the UI thread, calls itself
    ''' again through Invoke. Invoke is synchronous, so the worker waits until the control is
    ''' updated.
    ''' </summary>
    Private Delegate Sub SetStatusDelegate(ByVal state As String)
    Private Sub SetStatus(ByVal state As String)
        If (lblStatus.InvokeRequired) Then
            Dim d As New SetStatusDelegate(AddressOf SetStatus)
            Me.Invoke(d, New Object() {state})
        Else
            lblStatus.Text = state
            ' DoEvents makes the label repaint at once even when called from a long-running
            ' UI-thread method such as FillGrid.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    Private Delegate Sub SetProgressVisibilityDelegate(ByVal visible As Boolean)
    Private Sub SetProgressVisibility(ByVal visible As Boolean)
        If (prbProgress.InvokeRequired) Then
            Dim d As New SetProgressVisibilityDelegate(AddressOf SetProgressVisibility)
            Me.Invoke(d, New Object() {visible})
        Else
            prbProgress.Visible = visible
        End If
    End Sub

    Private Delegate Sub SetProgressValueDelegate(ByVal value As Integer)
    Private Sub SetProgressValue(ByVal value As Integer)
        If (prbProgress.InvokeRequired) Then
            Dim d As New SetProgressValueDelegate(AddressOf SetProgressValue)
            Me.Invoke(d, New Object() {value})
        Else
            prbProgress.Value = value
        End If
    End Sub

    Private Delegate Function ThreadSafeMessageBoxShowDelegate(ByVal message As String, _
                                                       ByVal buttons As MessageBoxButtons, _
                                                       ByVal icon As MessageBoxIcon) As DialogResult
    ''' <summary>
    ''' Returns the button the user chose; when called from a worker, that thread blocks until the
    ''' dialog is answered.
    ''' </summary>
    Private Function ThreadSafeMessageBoxShow(ByVal message As String, _
                                                       ByVal buttons As MessageBoxButtons, _
                                                       ByVal icon As MessageBoxIcon) As DialogResult
        If (Me.InvokeRequired) Then
            Dim d As New ThreadSafeMessageBoxShowDelegate(AddressOf ThreadSafeMessageBoxShow)
            Return Me.Invoke(d, New Object() {message, buttons, icon})
        Else
            Return MessageBox.Show(Me, message, " ", buttons, icon)
        End If
    End Function

    Private Delegate Sub SetFoundBasesGridItemDelegate(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal value As Object)
    Private Sub SetFoundBasesGridItem(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal value As Object)
        If (grvFoundBases.InvokeRequired) Then
            Dim d As New SetFoundBasesGridItemDelegate(AddressOf SetFoundBasesGridItem)
            Me.Invoke(d, New Object() {columnIndex, rowIndex, value})
        Else
            grvFoundBases.Item(columnIndex, rowIndex).Value = value
        End If
    End Sub

    Private Delegate Sub SetFoundBasesGridCurrentCellDelegate(ByVal columnIndex As Integer, ByVal rowIndex As Integer)
    Private Sub SetFoundBasesGridCurrentCell(ByVal columnIndex As Integer, ByVal rowIndex As Integer)
        If (grvFoundBases.InvokeRequired) Then
            Dim d As New SetFoundBasesGridCurrentCellDelegate(AddressOf SetFoundBasesGridCurrentCell)
            Me.Invoke(d, New Object() {columnIndex, rowIndex})
        Else
            grvFoundBases.CurrentCell = grvFoundBases.Item(columnIndex, rowIndex)
        End If
    End Sub

    Private Delegate Sub SetFoundBasesGridSelectionModeDelegate(ByVal mode As DataGridViewSelectionMode)
    Private Sub SetFoundBasesGridSelectionMode(ByVal mode As DataGridViewSelectionMode)
        If (grvFoundBases.InvokeRequired) Then
            Dim d As New SetFoundBasesGridSelectionModeDelegate(AddressOf SetFoundBasesGridSelectionMode)
            Me.Invoke(d, New Object() {mode})
        Else
            grvFoundBases.SelectionMode = mode
        End If
    End Sub

    Private Delegate Sub SetControlEnableDelegate(ByVal ctrl As Control, ByVal enable As Boolean)
    Private Sub SetControlEnable(ByVal ctrl As Control, ByVal enable As Boolean)
        If (Me.InvokeRequired) Then
            Dim d As New SetControlEnableDelegate(AddressOf SetControlEnable)
            Me.Invoke(d, New Object() {ctrl, enable})
        Else
            ctrl.Enabled = enable
        End If
    End Sub

    Private Delegate Sub SetButtonExitTextDelegate(ByVal txt As String)
    Private Sub SetButtonExitText(ByVal txt As String)
        If (Me.InvokeRequired) Then
            Dim d As New SetButtonExitTextDelegate(AddressOf SetButtonExitText)
            Me.Invoke(d, New Object() {txt})
        Else
            btnExit.Text = txt
        End If
    End Sub

    Private Delegate Function ThreadSafeGetMeDelegate() As IWin32Window
    ''' <summary>
    ''' Returns the form as an IWin32Window owner, obtained on the UI thread when called from
    ''' elsewhere.
    ''' </summary>
    Private Function ThreadSafeGetMe() As IWin32Window
        If (Me.InvokeRequired) Then
            Dim d As New ThreadSafeGetMeDelegate(AddressOf ThreadSafeGetMe)
            Return CType(Me.Invoke(d), IWin32Window)
        Else
            Return Me
        End If
    End Function

#End Region

    '-----------------------------------------------------------------------------
#Region "Работа с поиском-маской файлов резервных копий баз"

    ''' <summary>
    ''' Touches controls directly, so it must run on the UI thread; its callers are the click
    ''' handler, RunWorkerCompleted and FillGrid.
    ''' </summary>
    Private Sub SearchBakEnableDisableControls(ByVal enable As Boolean)
        trvFoldersChoose.Enabled = enable
        btnSearch.Enabled = enable
        If (Not enable) Then
            btnExit.Text = "Отмена"
        Else
            btnExit.Text = "Выход"
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; e.Result becomes the list of found .bak paths.
    ''' </summary>
    Private Sub _backgroundBakFileSearch_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwBakFileSearch.DoWork
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        e.Result = BackgroundBakFileSearch(CType(e.Argument, IList(Of String)), worker, e)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Error and cancellation are checked before e.Result is read, because
    ''' reading Result in those cases throws; the grid then stays empty.
    ''' </summary>
    Private Sub _backgroundBakFileSearch_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwBakFileSearch.RunWorkerCompleted
        SearchBakEnableDisableControls(True)
        If (e.Error IsNot Nothing Or e.Cancelled) Then
            SetStatus(String.Empty)
            SetProgressVisibility(False)
            Return
        End If

        FillGrid(CType(e.Result, List(Of String)))

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Progress moves from 33 to 66 while headers are read and from 66 to 99
    ''' while rows are added. Rows come in groups: a full backup with Tag -1, then its logs with Tag
    ''' equal to its index i. Example: A (i=0) with two logs and B (i=1) with none gives rows A(-1),
    ''' A1(0), A2(0), B(-1).
    ''' </summary>
    Private Sub FillGrid(ByVal fileList As List(Of String))
        Dim bakFiles As List(Of BakFileInfo)
        Dim trnFiles As List(Of BakFileInfo)
        Dim dataGridView As DataGridView
        Dim i, j, rowIndex As Integer

        Cursor = Cursors.WaitCursor

        SetProgressValue(33)
        SetStatus(_statusMessages(1))
        bakFiles = GetBakFileList(fileList)
        rowIndex = 0
        ' Rows are written by code, so the cell handlers must not spread values between groups
        ' while the grid is filled.
        _isGridUserChange = False

        For i = 0 To bakFiles.Count - 1
            ' Example: with 4 full backups, the second (i=1) sets 66 + 2*33\4 = 66 + 16 = 82.
            SetProgressValue(66 + (i + 1) * 33 \ bakFiles.Count)
            trnFiles = GetTrnFileList(bakFiles(i))

            dataGridView = grvFoundBases
            dataGridView.Rows.Add()

            dataGridView.Item(COL_RESTORED, rowIndex).Value = checkImages.Images(0)
            dataGridView.Item(COL_TYPE, rowIndex).Value = fileTypeImages.Images(0)
            dataGridView.Item(COL_DBNAME, rowIndex).Value = bakFiles(i).DatabaseName
            dataGridView.Item(COL_DATETIME, rowIndex).Value = bakFiles(i).FinishDate
            dataGridView.Item(COL_FILENAME, rowIndex).Value = bakFiles(i).FileName
            dataGridView.Item(COL_SIZE, rowIndex).Value = bakFiles(i).BackupSize
            dataGridView.Item(COL_FIRSTLSN, rowIndex).Value = bakFiles(i).FirstLsn
            dataGridView.Item(COL_LASTLSN, rowIndex).Value = bakFiles(i).LastLsn
            dataGridView.Item(COL_DATAFILE, rowIndex).Value = bakFiles(i).DataFile
            dataGridView.Item(COL_TRANSACTIONFILE, rowIndex).Value = bakFiles(i).TransactionFile
            dataGridView.Rows(rowIndex).Tag = -1
            rowIndex += 1
            If Not trnFiles Is Nothing Then
                For j = 0 To trnFiles.Count - 1
                    dataGridView.Rows.Add()

                    dataGridView.Item(COL_RESTORED, rowIndex).Value = checkImages.Images(0)
                    dataGridView.Item(COL_TYPE, rowIndex).Value = fileTypeImages.Images(1)
                    dataGridView.Item(COL_DBNAME, rowIndex).Value = trnFiles(j).DatabaseName
                    dataGridView.Item(COL_DATETIME, rowIndex).Value = trnFiles(j).FinishDate
                    dataGridView.Item(COL_FILENAME, rowIndex).Value = trnFiles(j).FileName
                    dataGridView.Item(COL_SIZE, rowIndex).Value = trnFiles(j).BackupSize
                    dataGridView.Item(COL_FIRSTLSN, rowIndex).Value = trnFiles(j).FirstLsn
                    dataGridView.Item(COL_LASTLSN, rowIndex).Value = trnFiles(j).LastLsn
                    dataGridView.Item(COL_DATAFILE, rowIndex).Value = trnFiles(j).DataFile
                    dataGridView.Item(COL_TRANSACTIONFILE, rowIndex).Value = trnFiles(j).TransactionFile
                    dataGridView.Rows(rowIndex).Tag = i
                    rowIndex += 1
                Next
            End If
        Next

        _isGridUserChange = True
        SetProgressValue(100)
        SetStatus(String.Empty)
        SetProgressVisibility(False)
        SearchBakEnableDisableControls(True)
        btnRestore.Enabled = True
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Returns used space, total minus free, of the volume holding path; the search progress is
    ''' measured against it.
    ''' </summary>
    Private Shared Function GetDiskSize(ByVal path As String) As ULong
        Dim freeBytesAvailable, totalNumberOfBytes, totalNumberOfFreeBytes As ULong

        Try
            GetDiskFreeSpaceEx(path, freeBytesAvailable, totalNumberOfBytes, totalNumberOfFreeBytes)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' Outside Windows (Mono) there is no kernel32: DriveInfo gives the sizes of the path's drive.
            Dim drive As New DriveInfo(System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(path)))
            totalNumberOfBytes = CULng(drive.TotalSize)
            totalNumberOfFreeBytes = CULng(drive.TotalFreeSpace)
        End Try

        Return totalNumberOfBytes - totalNumberOfFreeBytes
    End Function

    ''' <summary>
    ''' The first pass sums used space once per drive. The drive is taken from the first two
    ''' characters, lowercased, so "C:\Backups" and "c:\Data" both count as "c:". The second pass
    ''' collects files folder by folder. Cancellation is checked before each folder and GoTo skips
    ''' the rest. The busy flag is cleared on every exit path.
    ''' </summary>
    Private Function BackgroundBakFileSearch(ByVal dirs As IList(Of String), ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As List(Of String)
        Dim disk As String
        Dim diskList As New List(Of String)
        Dim fileList As New List(Of String)

        _isSearchProgressBackground = True

        _searchProgressTotalSize = 0
        For Each dir As String In dirs
            ' Each chosen path must be at least two characters long, such as a drive letter and
            ' colon.
            disk = dir.Substring(0, 2).ToLower()
            If Not diskList.Contains(disk) Then
                diskList.Add(disk)
                _searchProgressTotalSize += GetDiskSize(disk)
            End If
        Next
        _searchProgressSize = 0

        For Each dir As String In dirs
            If worker.CancellationPending Then
                e.Cancel = True
                GoTo GoOut
            End If
            fileList.AddRange(GetBakFileListInDirRecursively(dir, worker, e))
        Next
GoOut:
        _isSearchProgressBackground = False

        Return fileList
    End Function

    ''' <summary>
    ''' Depth-first: subfolders are searched before this folder's own files. A folder that cannot be
    ''' listed (for example, access denied) is skipped silently by the empty Catch blocks, so the
    ''' search continues elsewhere. Stops and sets e.Cancel when cancellation is pending.
    ''' </summary>
    Private Function GetBakFileListInDirRecursively(ByVal path As String, ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As String()
        Dim fileList As New List(Of String)
        Dim dir As String
        Dim file As String

        If worker.CancellationPending Then
            e.Cancel = True
            Return Nothing
        End If

        Try
            For Each dir In Directory.GetDirectories(path)
                fileList.AddRange(GetBakFileListInDirRecursively(dir, worker, e))
            Next
        Catch

        End Try
        Try
            ' Case-insensitive mask as on Windows: the program's backups are *.BAK (outside Windows masks are case-sensitive).
            For Each file In Directory.GetFiles(path).Where(Function(f) f.EndsWith(".bak", StringComparison.OrdinalIgnoreCase))
                fileList.Add(file)
                _searchProgressSize += CULng(New System.IO.FileInfo(file).Length)
                ' Example: 2 GB of backups found against 60 GB used gives CInt(33 * 2 / 60) = 1.
                SetProgressValue(CInt(33.0 * _searchProgressSize / _searchProgressTotalSize))
            Next
        Catch

        End Try

        Return fileList.ToArray()
    End Function

    ''' <summary>
    ''' Reads each file's header through BakFileInfo.GetBakFileInfo and drops files for which it
    ''' returns Nothing. It then sorts with CompareByFinishDateAsc, which fixes the order of groups
    ''' in the grid. Example: with 3 files, the first sets progress to 33 + 33\3 = 44.
    ''' </summary>
    Private Function GetBakFileList(ByVal fileList As List(Of String)) As List(Of BakFileInfo)
        Dim bakFile As BakFileInfo
        Dim bakFiles As New List(Of BakFileInfo)
        Dim i As Integer

        For i = 0 To fileList.Count - 1
            SetProgressValue(33 + (i + 1) * 33 \ fileList.Count)
            bakFile = BakFileInfo.GetBakFileInfo(fileList(i), True)
            If Not bakFile Is Nothing Then
                bakFiles.Add(bakFile)
            End If
        Next

        bakFiles.Sort(AddressOf BakFileInfo.CompareByFinishDateAsc)

        Return bakFiles

    End Function

    ''' <summary>
    ''' Builds the log chain for one full backup from the .trn files in the backup's own folder. The
    ''' first link is a log of the same database whose FirstLsn..LastLsn range covers the backup's
    ''' CheckpointLsn. Each next link has FirstLsn equal to the previous LastLsn. Example:
    ''' checkpoint 100 with logs [90-150], [150-200] and [300-400] yields the first two; the third
    ''' never links.
    ''' </summary>
    Private Function GetTrnFileList(ByVal bakInfo As BakFileInfo) As List(Of BakFileInfo)
        Dim trnInfoList As New List(Of BakFileInfo)
        Dim trnInfo As BakFileInfo
        Dim path As String = New FileInfo(bakInfo.FileName).Directory.FullName
        Dim file As String
        Dim trns As List(Of BakFileInfo)
        Dim currIdx As Integer = -1
        Dim cnt As Integer
        Dim nextLSN As String

        ' The cache holds its own copy and trnInfoList is always a fresh list, because RemoveAt
        ' below changes the working list and must not change the cached one.
        If (Not _cacheTrnFiles.ContainsKey(path)) Then
            For Each file In Directory.GetFiles(path, "*.trn")
                trnInfo = BakFileInfo.GetBakFileInfo(file, False)
                If (trnInfo IsNot Nothing) Then
                    trnInfoList.Add(trnInfo)
                End If
            Next

            _cacheTrnFiles.Add(path, New List(Of BakFileInfo)(trnInfoList))
        Else
            trnInfoList.AddRange(_cacheTrnFiles(path))
        End If

        trns = New List(Of BakFileInfo)

        For i As Integer = 0 To trnInfoList.Count - 1
            If (trnInfoList(i).DatabaseName = bakInfo.DatabaseName AndAlso _
                                     trnInfoList(i).FirstLsn <= bakInfo.CheckpointLsn AndAlso _
                                     trnInfoList(i).LastLsn >= bakInfo.CheckpointLsn) Then
                currIdx = i
                Exit For
            End If
        Next

        If (currIdx <> -1) Then
            trns.Add(trnInfoList(currIdx))
            nextLSN = trnInfoList(currIdx).LastLsn
            trnInfoList.RemoveAt(currIdx)
            ' cnt bounds the number of passes by the logs left after the first link, so the loop
            ' ends even when no log continues the chain.
            cnt = trnInfoList.Count
            While (trnInfoList.Count <> 0 AndAlso cnt <> 0)
                For i As Integer = 0 To trnInfoList.Count - 1
                    If (trnInfoList(i).DatabaseName = bakInfo.DatabaseName AndAlso _
                        trnInfoList(i).FirstLsn = nextLSN) Then

                        nextLSN = trnInfoList(i).LastLsn
                        trns.Add(trnInfoList(i))
                        trnInfoList.RemoveAt(i)
                        Exit For
                    End If
                Next
                cnt -= 1
            End While
        End If

        Return trns
    End Function

#End Region

    '-----------------------------------------------------------------------------
#Region "Работа с восстановаением файлов"

    ''' <summary>
    ''' Returns the logical names and physical paths of the first two file rows, taken as data then
    ''' log. It tries the database's sysfiles first (this works only if the database already exists)
    ''' and otherwise falls back to RESTORE FILELISTONLY on the backup. Failures are swallowed, so
    ''' the outputs stay empty strings if both fail.
    ''' </summary>
    Private Sub GetDBDataFiles(ByVal baseName As String, ByVal bakFile As String, ByRef mdfName As String, ByRef ldfName As String, ByRef mdfFile As String, ByRef ldfFile As String)
        Dim r As SQLDMO.QueryResults

        mdfFile = String.Empty
        mdfName = String.Empty
        ldfFile = String.Empty
        ldfName = String.Empty

        Try
            ' Bracket quoting with "]" doubled, and the path's quotes doubled below, keep the name
            ' and path intact inside the SQL text.
            Dim quotedBaseName As String = "[" & baseName.Replace("]", "]]") & "]"
            r = _oSqlServer.ExecuteWithResults("SELECT " & quotedBaseName & "..sysfiles.name, " & quotedBaseName & "..sysfiles.filename FROM " & quotedBaseName & "..sysfiles")
            mdfFile = r.GetColumnString(1, 2).Trim()
            ldfFile = r.GetColumnString(2, 2).Trim()
            mdfName = r.GetColumnString(1, 1).Trim()
            ldfName = r.GetColumnString(2, 1).Trim()
        Catch ex As Exception

        End Try

        If mdfFile.Length = 0 Then
            Try
                r = _oSqlServer.ExecuteWithResults("Restore FILELISTONLY FROM DISK = '" & bakFile.Replace("'", "''") & "'")
                mdfFile = r.GetColumnString(1, 2).Trim()
                ldfFile = r.GetColumnString(2, 2).Trim()
                mdfName = r.GetColumnString(1, 1).Trim()
                ldfName = r.GetColumnString(2, 1).Trim()
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Called from the worker thread, hence the Invoke-based setters; it also sets the restore busy
    ''' flag that IsCanBreakBackgroundProcess checks.
    ''' </summary>
    Private Sub RestoreBakEnableDisableControls(ByVal enable As Boolean)
        SetControlEnable(trvFoldersChoose, enable)
        SetControlEnable(grvFoundBases, enable)
        SetControlEnable(btnSearch, enable)
        SetControlEnable(btnRestore, enable)

        If (enable) Then
            SetButtonExitText("Выход")
            _isRestoreProgressBackground = False
        Else
            SetButtonExitText("Отмена")
            _isRestoreProgressBackground = True
        End If
    End Sub

    Private Sub bwRestoreBakFiles_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwRestoreBakFiles.DoWork
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        ' Controls are disabled from the worker itself, before any restore work starts.
        RestoreBakEnableDisableControls(False)
        e.Result = RestoreBakFilesFromGrid(worker, e)
    End Sub

    Private Sub bwRestoreBakFiles_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwRestoreBakFiles.ProgressChanged
        SetProgressValue(e.ProgressPercentage)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread; an unhandled exception from the restore is reported here, while
    ''' errors in single files were already handled inside RestoreBakGroup.
    ''' </summary>
    Private Sub bwRestoreBakFiles_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwRestoreBakFiles.RunWorkerCompleted
        RestoreBakEnableDisableControls(True)
        SetStatus(String.Empty)
        SetProgressVisibility(False)
        If (e.Error IsNot Nothing) Then
            FormExtension.ErrorBox(Me, "При восстановлении произошла ошибка", e.Error)
        End If
    End Sub

    ''' <summary>
    ''' The first file of a group (isBakFile) is a full backup and is restored with ReplaceDatabase
    ''' and relocation; later files are restored as logs. LastRestore is True only for the group's
    ''' last file, which brings the database online; earlier steps leave it waiting for more logs.
    ''' Failure is returned as False plus the exception message.
    ''' </summary>
    Private Function RestoreFile(ByVal fileName As String, ByVal dbName As String, ByVal isBakFile As Boolean, _
                    ByVal isLastFile As Boolean, ByRef exceptionMessage As String) As Boolean
        Dim dataFile, ldfFile, mdfFile, trnFile As String
        Dim restore As SQLDMO.Restore = _oRestore

        exceptionMessage = String.Empty

        With restore
            .Files = "[" & fileName & "]"

            If (isBakFile) Then
                dataFile = String.Empty
                mdfFile = String.Empty
                trnFile = String.Empty
                ldfFile = String.Empty
                ' Arguments are positional: mdfFile and ldfFile here receive the logical data and
                ' log names, and dataFile and trnFile receive physical paths, which the grid
                ' values below then replace.
                GetDBDataFiles(dbName, fileName, mdfFile, ldfFile, dataFile, trnFile)

                dataFile = CStr(grvFoundBases.Item(COL_DATAFILE, _restoreProgressOffset).Value)
                trnFile = CStr(grvFoundBases.Item(COL_TRANSACTIONFILE, _restoreProgressOffset).Value)

                .Action = SQLDMO.SQLDMO_RESTORE_TYPE.SQLDMORestore_Database
                .ReplaceDatabase = True
                ' Pairs each logical name with its new physical path, in the bracketed list form
                ' that SQL-DMO RelocateFiles takes, so the files go to the folders shown in the
                ' grid.
                .RelocateFiles = "[" & mdfFile & "], " & _
                               "[" & dataFile & "], " & _
                               "[" & ldfFile & "], " & _
                               "[" & trnFile & "]"
            Else
                .Action = SQLDMO.SQLDMO_RESTORE_TYPE.SQLDMORestore_Log
            End If

            If isLastFile Then
                .LastRestore = True
            Else
                .LastRestore = False
            End If

            Try
                .SQLRestore(_oSqlServer)
            Catch ex As Exception
                exceptionMessage = ex.Message
                Return False
            End Try

        End With

        Return True
    End Function

    Private Sub RenewUsersList(ByVal dbName As String)
        Dim usersToAdd As New List(Of String)
        Dim usersCount As Integer
        Dim bdUser As SQLDMO._User
        Dim currentUser, baseUser As String
        Dim newUser As SQLDMO.User

        usersCount = _oSqlServer.Databases.Item(dbName).Users.Count

        For i As Integer = 1 To usersCount
            bdUser = _oSqlServer.Databases.Item(dbName).Users.Item(usersCount - i + 1)
            If (Not String.IsNullOrEmpty(bdUser.Login)) Then
                usersToAdd.Add(bdUser.Login)
            End If

            Try
                bdUser.Remove()
            Catch exRemove As Exception

            End Try
        Next

        currentUser = _oSqlServer.TrueLogin
        currentUser = currentUser.Substring(currentUser.IndexOf("\") + 1)
        newUser = New SQLDMO.User
        newUser.Login = _oSqlServer.TrueLogin
        newUser.Name = currentUser
        _oSqlServer.Databases.Item(dbName).Users.Add(newUser)
        _oSqlServer.Databases.Item(dbName).DatabaseRoles.Item("Market_Client").AddMember(newUser.Name)

        For i As Integer = 1 To _oSqlServer.Logins.Count
            If (_oSqlServer.Logins.Item(i).Type = SQLDMO.SQLDMO_LOGIN_TYPE.SQLDMOLogin_NTUser AndAlso _
                usersToAdd.Contains(_oSqlServer.Logins.Item(i).Name)) Then

                Try
                    baseUser = _oSqlServer.Logins.Item(i).Name
                    bdUser = New SQLDMO.User
                    bdUser.Login = baseUser
                    bdUser.Name = baseUser.Substring(baseUser.IndexOf("\") + 1)
                    _oSqlServer.Databases.Item(dbName).Users.Add(bdUser)
                    _oSqlServer.Databases.Item(dbName).DatabaseRoles.Item("Market_Client").AddMember(bdUser.Name)
                Catch

                End Try

            End If
        Next

        Utils.SetOwnerDBToService(_oSqlServer, dbName)

        Try
            currentUser = _oSqlServer.TrueLogin
            currentUser = currentUser.Substring(currentUser.IndexOf("\") + 1)
            ' Marks the current user as administrator in the application's own users table; an
            ' error here, such as the table being absent, is ignored.
            _oSqlServer.Databases.Item(dbName).ExecuteImmediate("UPDATE    Пользователи " & _
                                                          "SET  Администратор = 1 " & _
                                                          " WHERE     ([Имя пользователя] = '" & _
                                                          currentUser.Replace("'", "''") & "')")
        Catch

        End Try

        ' Full recovery is needed so that the database can later be backed up by transaction log
        ' again.
        CType(_oSqlServer.Databases.Item(dbName).DBOption, SQLDMO.DBOption2).RecoveryModel = SQLDMO.SQLDMO_RECOVERY_TYPE.SQLDMORECOVERY_Full
    End Sub

    ''' <summary>
    ''' fileList is one group: the full backup followed by its logs in chain order, lying in
    ''' consecutive rows from _restoreProgressOffset. Returns True to let the caller go on to the
    ''' next group and False to stop the whole restore. If the database exists and overwriting is
    ''' declined, the group is skipped or the run stopped, as the user chooses.
    ''' </summary>
    Private Function RestoreBakGroup(ByVal fileList() As String, ByVal dbName As String, ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As Boolean
        Dim isLast, isFirst As Boolean
        Dim i As Integer

        SetFoundBasesGridCurrentCell(0, _restoreProgressOffset)
        If (Utils.IsDBExist(_oSqlServer, dbName) AndAlso _
            ThreadSafeMessageBoxShow("База с именем " & dbName & " уже существует на сервере. Восстановить поверх существующей?", _
                                     MessageBoxButtons.YesNo, _
                                     MessageBoxIcon.Exclamation) <> DialogResult.Yes) Then

            If (ThreadSafeMessageBoxShow("Продолжить процесс восстановления?", _
                                         MessageBoxButtons.YesNo, _
                                         MessageBoxIcon.Question) = DialogResult.Yes) Then

                Return True
            Else
                Return False
            End If
        End If

        Dim ex As String
        Dim returnValue As Boolean = True

        _oRestore = New SQLDMO.Restore()

        With _oRestore
            .Database = dbName

            For i = 0 To fileList.Length - 1

                If worker.CancellationPending Then
                    e.Cancel = True
                    Return False
                End If

                ' Progress at the start of each file: the share of rows before this one.
                SetProgressValue(_restoreProgressOffset * 100 \ grvFoundBases.Rows.Count)

                If (i = fileList.Length - 1) Then
                    isLast = True
                Else
                    isLast = False
                End If

                If (i = 0) Then
                    isFirst = True
                Else
                    isFirst = False
                End If

                ex = String.Empty
                SetFoundBasesGridCurrentCell(COL_RESTORED, _restoreProgressOffset)
                ' A failed file ends the group: the user chooses between stopping everything
                ' (False) and going on to the next group (True). In both cases the remaining files
                ' of this group and RenewUsersList are skipped.
                If Not RestoreFile(fileList(i), dbName, isFirst, isLast, ex) Then

                    Dim msg As String
                    msg = "При восстановлении " & fileList(i) & " произошла ошибка. " & _
                        vbCrLf

                    If Not String.IsNullOrEmpty(ex) Then
                        msg &= ex & vbCrLf
                    End If

                    msg &= "Продолжить процесс восстановление?"

                    If ThreadSafeMessageBoxShow(msg, _
                        MessageBoxButtons.YesNo, _
                        MessageBoxIcon.Exclamation) <> DialogResult.Yes Then

                        Return False
                    Else
                        Return True
                    End If
                End If

                ' Marks the row as restored and unchecks it, so running the restore again does not
                ' repeat it.
                SetFoundBasesGridItem(COL_RESTORED, _restoreProgressOffset, checkImages.Images(1))
                SetFoundBasesGridItem(COL_RESTORE, _restoreProgressOffset, False)

                _restoreProgressOffset += 1
            Next
        End With

        ' Users are rebuilt only after every file in the group succeeded and no cancellation is
        ' pending.
        _oRestore = Nothing

        If worker.CancellationPending Then
            e.Cancel = True
            Return False
        End If

        RenewUsersList(dbName)

        Return returnValue
    End Function

    ''' <summary>
    ''' Runs on the worker thread and connects to the local default instance. It walks the rows and
    ''' skips unchecked ones. A run of checked rows forms a group that ends at the next full-backup
    ''' row or the first unchecked row. Example: A(-1, checked), A1(0, checked), A2(0, unchecked),
    ''' B(-1, checked) gives groups [A, A1] and [B]. The database name comes from the group's first
    ''' row.
    ''' </summary>
    Private Function RestoreBakFilesFromGrid(ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs) As Boolean
        Dim i As Integer
        Dim bakGroupFiles As List(Of String)
        Dim dbName As String = String.Empty

        SetStatus(_statusMessages(2))
        SetProgressValue(0)
        SetProgressVisibility(True)
        SetFoundBasesGridSelectionMode(DataGridViewSelectionMode.FullRowSelect)

        _oSqlServer = New SQLDMO.SQLServer
        With _oSqlServer
            Try
                .LoginSecure = True
                .Connect()
            Catch exInner As Exception
                ThreadSafeMessageBoxShow("Не удалось подключится к SQL серверу" & vbCrLf & exInner.Message, _
                                         MessageBoxButtons.OK, _
                                         MessageBoxIcon.Error)
                Return False
            End Try
        End With

        ' Status images and check boxes are written during the restore, so the grid handlers are
        ' muted until the Finally.
        _isGridUserChange = False
        Try
            i = 0

            ' Safe from division by zero because btnRestore_Click refuses an empty grid.
            _restoreProgressSmallStep = 100.0 / grvFoundBases.Rows.Count
            While i < grvFoundBases.Rows.Count
                _restoreProgressOffset = i
                SetProgressValue((_restoreProgressOffset * 100) \ (grvFoundBases.Rows.Count))
                If grvFoundBases(COL_RESTORE, i).Value = True Then
                    bakGroupFiles = New List(Of String)
                    While i < grvFoundBases.Rows.Count AndAlso grvFoundBases(COL_RESTORE, i).Value = True

                        ' A second full-backup row starts a new group even when it is checked, so
                        ' each group has exactly one full backup at its head.
                        If bakGroupFiles.Count <> 0 Then
                            If (grvFoundBases.Rows(i).Tag = -1) Then
                                Exit While
                            End If
                        End If

                        bakGroupFiles.Add(CType(grvFoundBases(COL_FILENAME, i).Value, String))

                        If String.IsNullOrEmpty(dbName) Then
                            dbName = CType(grvFoundBases(COL_DBNAME, i).Value, String)
                        End If

                        i += 1
                    End While

                    If Not RestoreBakGroup(bakGroupFiles.ToArray(), dbName, worker, e) Then
                        Exit While
                    End If

                    dbName = String.Empty
                Else
                    i += 1
                End If
            End While

        Finally
            ' Runs whether the walk ended normally, was stopped by RestoreBakGroup or threw, so
            ' the connection is always released and the grid handlers re-enabled.
            _oSqlServer.Close()
            _oSqlServer = Nothing
            _isGridUserChange = True
        End Try
        SetFoundBasesGridSelectionMode(DataGridViewSelectionMode.CellSelect)
        SetProgressValue(100)
        SetStatus(String.Empty)
        SetProgressVisibility(False)

        Return True
    End Function

    ''' <summary>
    ''' Resets every status image to "not restored"; CellValueChanged calls it with
    ''' _isGridUserChange already False, so these writes are ignored.
    ''' </summary>
    Private Sub ClearRestoredColumns()
        Dim i As Integer
        For i = 0 To grvFoundBases.Rows.Count - 1
            grvFoundBases.Item(COL_RESTORED, i).Value = checkImages.Images(0)
        Next
    End Sub

#End Region

    '-----------------------------------------------------------------------------
#Region "Изменение ячеек grvFoundBases"

    ''' <summary>
    ''' Keeps a group's checked rows a prefix that starts at its full-backup row. Unchecking a
    ''' full-backup or log row unchecks the later logs of that group. Checking a log row walks up to
    ''' the full-backup row, checking each row and copying this row's database name and target
    ''' paths. Checking a full-backup row changes nothing else.
    ''' </summary>
    Private Sub UpdateRestoreColumn(ByVal columnIndex As Integer, ByVal rowIndex As Integer)
        Dim restoreValue As Boolean = CBool(grvFoundBases(columnIndex, rowIndex).Value)

        If grvFoundBases.Rows(rowIndex).Tag = -1 Then
            If Not restoreValue Then
                rowIndex += 1
                While rowIndex < grvFoundBases.Rows.Count AndAlso grvFoundBases.Rows(rowIndex).Tag <> -1
                    grvFoundBases.Item(columnIndex, rowIndex).Value = False
                    rowIndex += 1
                End While
            End If
        Else
            If (restoreValue) Then
                Dim baseName As String = CType(grvFoundBases.Item(COL_DBNAME, rowIndex).Value, String)
                Dim dataFile As String = CType(grvFoundBases.Item(COL_DATAFILE, rowIndex).Value, String)
                Dim trnFile As String = CType(grvFoundBases.Item(COL_TRANSACTIONFILE, rowIndex).Value, String)
                ' The Do loop writes the row it lands on before testing its Tag, so the
                ' full-backup row itself is included and the walk stops there.
                Do
                    rowIndex -= 1
                    grvFoundBases.Item(COL_RESTORE, rowIndex).Value = True
                    grvFoundBases.Item(COL_DBNAME, rowIndex).Value = baseName
                    grvFoundBases.Item(COL_DATAFILE, rowIndex).Value = dataFile
                    grvFoundBases.Item(COL_TRANSACTIONFILE, rowIndex).Value = trnFile
                Loop While grvFoundBases.Rows(rowIndex).Tag <> -1
            Else
                rowIndex += 1
                While rowIndex < grvFoundBases.Rows.Count AndAlso grvFoundBases.Rows(rowIndex).Tag <> -1
                    grvFoundBases.Item(columnIndex, rowIndex).Value = False
                    rowIndex += 1
                End While

            End If
        End If
    End Sub

    ''' <summary>
    ''' Same walk as UpdateTextColumnItems, except that the upward pass always writes COL_DBNAME.
    ''' Downward passes stop at the first unchecked row or the next group.
    ''' </summary>
    Private Sub UpdateDBNameColumn(ByVal columnIndex As Integer, ByVal rowIndex As Integer)
        Dim columnValue As String = CType(grvFoundBases.Item(columnIndex, rowIndex).Value, String)
        Dim savedRowIndex As Integer

        If (grvFoundBases.Rows(rowIndex).Tag = -1) Then
            rowIndex += 1
            While (rowIndex < grvFoundBases.Rows.Count) AndAlso (grvFoundBases.Rows(rowIndex).Tag <> -1) AndAlso _
                    (grvFoundBases.Item(COL_RESTORE, rowIndex).Value <> False)
                grvFoundBases.Item(columnIndex, rowIndex).Value = columnValue
                rowIndex += 1
            End While
        Else
            If Not CBool(grvFoundBases.Item(COL_RESTORE, rowIndex).Value) Then
                Exit Sub
            End If

            savedRowIndex = rowIndex
            Do
                rowIndex -= 1
                grvFoundBases.Item(COL_DBNAME, rowIndex).Value = columnValue
            Loop While grvFoundBases.Rows(rowIndex).Tag <> -1

            rowIndex = savedRowIndex
            rowIndex += 1
            While (rowIndex < grvFoundBases.Rows.Count) AndAlso _
                   (grvFoundBases.Rows(rowIndex).Tag <> -1) AndAlso _
                    Not CBool(grvFoundBases.Item(COL_RESTORE, rowIndex).Value = False)

                grvFoundBases.Item(columnIndex, rowIndex).Value = columnValue
                rowIndex += 1
            End While
        End If
    End Sub

    ''' <summary>
    ''' Copies an edited database name or path across the checked rows of a group. From a
    ''' full-backup row it goes down to the checked logs. From a checked log row it goes up to the
    ''' full-backup row and down to the checked logs. An unchecked log row keeps its value alone.
    ''' Example: editing A1 in A, A1, A2 (all checked) also sets A and A2.
    ''' </summary>
    Private Sub UpdateTextColumnItems(ByVal columnIndex As Integer, ByVal rowIndex As Integer)
        Dim value As String = CType(grvFoundBases.Item(columnIndex, rowIndex).Value, String)
        Dim savedRowIndex As Integer

        If (grvFoundBases.Rows(rowIndex).Tag = -1) Then
            rowIndex += 1
            While (rowIndex < grvFoundBases.Rows.Count) AndAlso _
                    (grvFoundBases.Rows(rowIndex).Tag <> -1) AndAlso _
                    (grvFoundBases.Item(COL_RESTORE, rowIndex).Value <> False)

                grvFoundBases.Item(columnIndex, rowIndex).Value = value
                rowIndex += 1
            End While
        Else
            If CType(grvFoundBases.Item(COL_RESTORE, rowIndex).Value, Boolean) = False Then
                Exit Sub
            End If

            savedRowIndex = rowIndex
            Do
                rowIndex -= 1
                grvFoundBases.Item(columnIndex, rowIndex).Value = value
            Loop While grvFoundBases.Rows(rowIndex).Tag <> -1

            rowIndex = savedRowIndex
            rowIndex += 1
            While (rowIndex < grvFoundBases.Rows.Count) AndAlso _
                   (grvFoundBases.Rows(rowIndex).Tag <> -1) AndAlso _
                    (CType(grvFoundBases.Item(COL_RESTORE, rowIndex).Value, Boolean) <> False)

                grvFoundBases.Item(columnIndex, rowIndex).Value = value
                rowIndex += 1
            End While
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when no job runs. Otherwise it offers to cancel the running job and
    ''' returns False either way, because cancellation is cooperative: the worker stops at its next
    ''' CancellationPending check, not at once.
    ''' </summary>
    Private Function IsCanBreakBackgroundProcess() As Boolean

        If (_isSearchProgressBackground) Then
            If (ThreadSafeMessageBoxShow("Прервать процесс поиска?", _
                    MessageBoxButtons.YesNo, _
                    MessageBoxIcon.Question) = DialogResult.Yes) Then

                bwBakFileSearch.CancelAsync()
            End If

            Return False

        ElseIf (_isRestoreProgressBackground) Then
            If (ThreadSafeMessageBoxShow("Прервать процесс восстановления?", _
                    MessageBoxButtons.YesNo, _
                    MessageBoxIcon.Question) = DialogResult.Yes) Then

                bwRestoreBakFiles.CancelAsync()
            End If

            Return False
        Else
            Return True
        End If
    End Function

#End Region

End Class
