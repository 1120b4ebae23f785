' Copies an existing backup file to a removable drive the user picks, on a BackgroundWorker, with
' progress and cancellation. Load and the refresh button fill the drive list, and Save builds the
' target path and locks the controls before starting the worker. DoWork runs CopyFileEx, whose
' callback either reports a percentage or cancels. RunWorkerCompleted closes the form on success
' and otherwise restores the idle controls. The Cancel button and form closing both go through
' TryCancelCopy, which waits until the worker has actually stopped.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Forms

Public Class SaveBackupForm

    Private bakFileName As String
    Private needFreeSpace As Long

    Public Sub New(ByVal successfullMessage As String, ByVal bakFileName As String)
        InitializeComponent()

        lblMessage.Text = successfullMessage
        Me.bakFileName = bakFileName
        ' FileInfo.Length throws if the backup file does not exist, so the constructor needs an
        ' existing file.
        needFreeSpace = New FileInfo(bakFileName).Length

        lblInfo.Text = "Для сохранения необходимо " + Utils.ConvertFileSizeToString(needFreeSpace)
    End Sub

    Private Sub SaveBackupForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadDrivesList()
    End Sub

    Private Sub LoadDrivesList()
        Dim drives As New List(Of DriveItem)

        For Each drc As DriveInfo In DriveInfo.GetDrives()
            If drc.DriveType = DriveType.Removable And drc.IsReady Then
                drives.Add(New DriveItem(drc))
            End If
        Next

        If drives.Count = 0 Then
            cbxRemovableDrive.DataSource = Nothing
            btnSave.Enabled = False
            ' During the first Load the warning is left to the Activated handler, so it appears
            ' over a visible form. A later refresh warns at once.
            If firstActivate = False Then
                WarningBoxNoRemovableDrives()
            End If
        Else
            cbxRemovableDrive.DataSource = drives
            btnSave.Enabled = True
        End If
    End Sub

    Private Sub WarningBoxNoRemovableDrives()
        Forms.WarningBox(Me, "Съемных носителей не обнаружено.")
    End Sub

    Private Sub btnRefreshDrives_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefreshDrives.Click
        LoadDrivesList()
    End Sub

    ''' <summary>
    ''' Returns True when no copy is running, or when the user agreed and the worker has finished.
    ''' Returns False only when the user declines. Cancel stays disabled meanwhile so the prompt
    ''' cannot be re-entered.
    ''' </summary>
    Private Function TryCancelCopy() As Boolean
        btnCancel.Enabled = False
        TryCancelCopy = True
        If bwrCopy.IsBusy Then
            If Me.AskBoxYesNo("Отменить сохранение?") = Windows.Forms.DialogResult.Yes Then
                bwrCopy.CancelAsync()
                lblInfo.Text = "Сохранение отменяется..."
                ' DoEvents lets the worker's messages posted to this UI thread run, and the loop
                ' relies on that to see IsBusy turn False.
                Do While bwrCopy.IsBusy
                    System.Threading.Thread.Sleep(1)
                    Application.DoEvents()
                Loop
            Else
                TryCancelCopy = False
            End If
        End If
        btnCancel.Enabled = True
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If bwrCopy.IsBusy = False Then
            Me.Close()
        Else
            TryCancelCopy()
        End If
    End Sub

    Private Sub bwrCopy_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwrCopy.DoWork
        Dim destinationFileName As String = CType(e.Argument, String)
        Dim bw As BackgroundWorker = CType(sender, BackgroundWorker)

        ' The worker is passed as lpData so the callback can check for cancellation. A False
        ' result with a cancellation pending counts as a cancel. Any other False result raises a
        ' Win32Exception built from the last Win32 error.
        If Utils.CopyFileEx(bakFileName, destinationFileName, AddressOf CopyFileExCallback, sender, Nothing, Utils.CopyFileFlags.NONE) = False Then
            If bw.CancellationPending Then
                e.Cancel = True
            Else
                Throw New System.ComponentModel.Win32Exception
            End If
        End If
    End Sub

    Private Function CopyFileExCallback(ByVal TotalFileSize As Long, _
                                ByVal TotalBytesTransferred As Long, _
                                ByVal StreamSize As Long, _
                                ByVal StreamBytesTransferred As Long, _
                                ByVal dwStreamNumber As UInteger, _
                                ByVal dwCallbackReason As Utils.CopyProgressCallbackReason, _
                                ByVal hSourceFile As IntPtr, _
                                ByVal hDestinationFile As IntPtr, _
                                ByRef lpData As Object _
                                    ) As Utils.CopyProgressResult
        Dim bw As BackgroundWorker = CType(lpData, BackgroundWorker)
        If bw.CancellationPending Then
            CopyFileExCallback = Utils.CopyProgressResult.PROGRESS_CANCEL
        Else
            ' This runs on the copying thread. Example: 50 MB of 200 MB transferred gives
            ' 100*50/200 = 25.
            bw.ReportProgress(CInt(100 * TotalBytesTransferred / TotalFileSize))
            CopyFileExCallback = Utils.CopyProgressResult.PROGRESS_CONTINUE
        End If
    End Function

    Private Sub bwrCopy_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwrCopy.ProgressChanged
        pbrCopy.Value = e.ProgressPercentage

        lblInfo.Text = "Сохраняется... " & pbrCopy.Value & "%"
    End Sub

    Private Sub bwrCopy_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwrCopy.RunWorkerCompleted
        ' On an error or a cancel, execution falls through to restore the idle state. Only a
        ' successful copy closes the form.
        If Not e.Error Is Nothing Then
            Forms.ErrorBox(Me, "Ошибка копирования: ", e.Error)
        Else
            If Not e.Cancelled Then
                Forms.InfoBox(Me, "Файл сохранен.")
                Me.Close()
                Exit Sub
            End If
        End If

        ' Undoes the lockout set in btnSave_Click so another attempt can be made.
        pbrCopy.Visible = False
        lblInfo.Text = "Для сохранения необходимо " + Utils.ConvertFileSizeToString(needFreeSpace)
        btnSave.Enabled = True
        cbxRemovableDrive.Enabled = True
        btnRefreshDrives.Enabled = True
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If cbxRemovableDrive.SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' The target is the drive root plus the source file name. For example, C:\bak\db.bak on
        ' drive E:\ becomes E:\db.bak.
        Dim destinationFileName As String = Path.Combine(DirectCast(cbxRemovableDrive.SelectedItem, DriveItem).Info.RootDirectory.FullName, Path.GetFileName(bakFileName))
        If File.Exists(destinationFileName) Then
            Dim messageString As String = String.Format("Файл {0} уже существует, перезаписать?", destinationFileName)
            If Me.AskBoxYesNo(messageString) = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
        End If

        pbrCopy.Minimum = 0
        pbrCopy.Maximum = 100
        pbrCopy.Value = 0
        pbrCopy.Visible = True
        lblInfo.Text = "Сохраняется..."
        ' These controls stay disabled while the worker runs, so a second RunWorkerAsync cannot be
        ' started while it is busy.
        btnSave.Enabled = False
        cbxRemovableDrive.Enabled = False
        btnRefreshDrives.Enabled = False

        bwrCopy.RunWorkerAsync(destinationFileName)
    End Sub

    Private Sub SaveBackupForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is vetoed only when the user refuses to cancel a running copy.
        e.Cancel = Not TryCancelCopy()
    End Sub

    ''' <summary>
    ''' Stays True until the first Activated event. LoadDrivesList reads it to defer its warning.
    ''' </summary>
    Private firstActivate As Boolean = True

    Private Sub SaveBackupForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If firstActivate Then
            firstActivate = False
            If cbxRemovableDrive.Items.Count = 0 Then
                WarningBoxNoRemovableDrives()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wraps a DriveInfo for the combo box. ToString supplies the display text of name and free
    ''' space.
    ''' </summary>
    Private Class DriveItem
        Public Text As String
        Public Info As DriveInfo

        Public Sub New(ByVal info As DriveInfo)
            Me.Info = info
            Dim drcFreeSpace As Long = 0
            Try
                ' If reading AvailableFreeSpace throws, the error is swallowed and the drive shows
                ' 0 free space rather than breaking the list.
                drcFreeSpace = info.AvailableFreeSpace
            Catch
            End Try

            Me.Text = String.Format("{0} Свободно: {1}", info.Name, Utils.ConvertFileSizeToString(drcFreeSpace))
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

End Class
