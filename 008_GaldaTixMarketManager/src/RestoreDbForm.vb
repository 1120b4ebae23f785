' Restores a SQL Server database on the local machine from a full backup file plus a chain of
' transaction-log backups from the same folder. SQL-DMO handles connections, header reads and the
' restore, and ADO.NET queries the file lists. On load the form connects the shared sqlServer
' object and lists the user databases. Picking a .bak file fills two grids: the backup grid holds
' the full backup in row 0 followed by logs ordered by LSN, and the file grid holds logical names
' with physical paths. The restore button then validates the input, restores up to the selected
' row, rebuilds the database users, sets owner and recovery model, and tells the owner form to
' refresh its list.
Imports System.Data.SqlClient
Imports GaldaTix.Utils.Forms
Imports SQLDMO


Public Class RestoreDbForm

    ''' <summary>
    ''' Connected once in restore_Load and used only for listing databases and reading backup
    ''' headers; the other methods open their own connections.
    ''' </summary>
    Private sqlServer As New SQLDMO.SQLServer
    ''' <summary>
    ''' Declared WithEvents so the PercentComplete handler can drive the progress bar; the click
    ''' handler assigns its local Restore object here before each SQLRestore call.
    ''' </summary>
    Private WithEvents restoreEvent As SQLDMO.Restore

#Region "Getters & setters"
    Private ReadOnly Property BaseName() As String
        Get
            Return Me.baseNameComboBox.Text
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs the checks in order and stops at the first failure with a single warning. A name
    ''' already in the list triggers an overwrite prompt that names the path in row 0 of the file
    ''' grid, and a final confirmation follows. Any answer other than Yes returns False.
    ''' </summary>
    Private Function CanRestore() As Boolean
        If String.IsNullOrEmpty(baseNameComboBox.Text) Then
            Me.WarningBox("Необходимо ввести или выбрать из уже существующих имя базы")
            Return False
        End If
        If bakTrnDataGridView.Rows.Count = 0 Then
            Me.WarningBox("Не выбран файл резервной копии базы данных")
            Return False
        End If
        If bakTrnDataGridView.SelectedRows.Count = 0 Then
            Me.WarningBox("Не отмечен файл резервной копии базы данных")
            Return False
        End If
        ' A separate short-lived connection is used only for the sysadmin test; the Finally
        ' releases the COM object even when Connect throws or the Return inside the Try leaves
        ' early.
        Dim testSrv As New SQLDMO.SQLServer
        Try
            testSrv.LoginSecure = True
            testSrv.Connect(System.Environment.MachineName)
            If Not testSrv.Issysadmin Then
                Me.WarningBox("Восстановление разрешено только администраторам.")
                Return False
            End If
        Finally
            If System.Runtime.InteropServices.Marshal.IsComObject(testSrv) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(testSrv)
        End Try

        ' Items holds the existing database names from Обновление_списка_баз, so a typed name that
        ' matches one of them counts as an overwrite.
        If Me.baseNameComboBox.Items.Contains(Me.baseNameComboBox.Text) Then
            Dim logicalBase As String = CStr(Me.mdfLdfFilePathDataGridView.Item(Me.realFileNameColumn.Index, 0).Value)
            Dim mess As String = String.Format("База с именем {0} уже существует на сервере," & vbCrLf & _
                                             "восстановить базу и разместить ее в файл {1}", Me.BaseName, logicalBase)
            If Me.AskBoxYesNo(mess, "Маркет Менеджер") <> DialogResult.Yes Then Return False
        End If
        Dim str As String = _
            String.Format("Восстановить базу '{0}' на сервере {1}", Me.BaseName, Environment.MachineName)
        If Me.AskBoxYesNo(str, "Маркет Менеджер") = DialogResult.No Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Restores rows 0 through the selected row. Example: with row 2 selected, row 0 is restored as
    ''' a full database with ReplaceDatabase and RelocateFiles, rows 1 and 2 are restored as logs,
    ''' and LastRestore is set only on row 2.
    ''' </summary>
    Private Sub restoreDbButton_Click(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) Handles restoreDbButton.Click
        If Not CanRestore() Then Exit Sub

        Dim i, k As Integer

        Dim srvEvent As New SQLDMO.SQLServer
        Dim restoreEvent As New SQLDMO.Restore
        Dim subList As New ArrayList
        srvEvent.LoginSecure = True
        srvEvent.Connect(System.Environment.MachineName)

        Cursor.Current = Cursors.WaitCursor
        Dim SelectedFont As New Font(Me.Font, FontStyle.Bold)
        Dim NormalFont As New Font(Me.Font, FontStyle.Regular)
        ' Rows below the selected one are never applied, so selecting an earlier log stops the
        ' chain at that point.
        Dim progress As Integer = bakTrnDataGridView.CurrentRow.Index
        For k = 0 To progress
            ' Bold marks the file now being restored. After it succeeds the font returns to normal
            ' and column 1 gets image 3.
            bakTrnDataGridView.Rows(k).Cells(2).Style.Font = SelectedFont
            bakTrnDataGridView.CurrentCell = bakTrnDataGridView.Rows(k).Cells(2)
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor
            Dim rp As SQLDMO.Restore = restoreEvent
            rp.Database = BaseName
            rp.Files = "[" & bakTrnDataGridView.Item(3, k).Value.ToString & "]"
            ' Only the final row recovers the database; until then SQL Server keeps it able to
            ' accept further log restores.
            rp.LastRestore = (k = progress)
            If k = 0 Then
                rp.Action = SQLDMO.SQLDMO_RESTORE_TYPE.SQLDMORestore_Database
                rp.ReplaceDatabase = True
                ' Pairs the logical name (column 0) with the target path (column 1) for file-grid
                ' rows 0 and 1, so both rows filled by FillMdfLdf must exist.
                rp.RelocateFiles = "[" & CStr(Me.mdfLdfFilePathDataGridView.Item(0, 0).Value) & "]," & _
                                   "[" & CStr(Me.mdfLdfFilePathDataGridView.Item(1, 0).Value) & "]," & _
                                   "[" & CStr(Me.mdfLdfFilePathDataGridView.Item(0, 1).Value) & "]," & _
                                   "[" & CStr(Me.mdfLdfFilePathDataGridView.Item(1, 1).Value) & "]"
            Else
                rp.Action = SQLDMO.SQLDMO_RESTORE_TYPE.SQLDMORestore_Log
            End If
            Try
                Me.restoreDbProgressBar.Visible = True
                ' The field must point at the object being restored so its PercentComplete events
                ' reach restoreEvent_PercentComplete.
                Me.restoreEvent = restoreEvent
                restoreEvent.SQLRestore(srvEvent)
            Catch ex As Exception
                ' Any exception is reported as a lock and ends the method. Rows restored before it
                ' stay applied, and the user, owner and recovery-model steps are skipped.
                Me.ErrorBox( _
                    "База данных заблокирована другим пользователем. Восстановление невозможно", _
                    ex)
                Cursor.Current = Cursors.Default
                Exit Sub
            Finally
                Me.restoreDbProgressBar.Visible = False
            End Try
            rp = Nothing
            bakTrnDataGridView.Rows(k).Cells(2).Style.Font = NormalFont
            bakTrnDataGridView.Item(1, k).Value = ImageList2.Images(3)
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor
        Next
        restoreEvent = Nothing


        'Убиваем пользователей подчистую
        Dim usercount As Integer = 0
        Try
            ' Walks the 1-based collection from last to first so that removing an item does not
            ' shift the indexes still to be visited; with 3 users the order is 3, 2, 1. Each
            ' non-empty login is saved in subList before removal, and removal errors are swallowed
            ' so the walk continues.
            usercount = srvEvent.Databases(BaseName).Users.Count
            For j As Integer = 1 To usercount
                If Not String.IsNullOrEmpty(srvEvent.Databases(BaseName).Users(usercount - j + 1).Login) Then
                    subList.Add(srvEvent.Databases(BaseName).Users(usercount - j + 1).Login)
                    Try
                        srvEvent.Databases(BaseName).Users(usercount - j + 1).Remove()
                    Catch
                    End Try
                End If
            Next
            'Вставляем текущего, а заодно он будет хозяином базы
            Dim TrueName As String = srvEvent.TrueLogin
            ' Keeps the part after the backslash: "DOMAIN\name" becomes "name". With no backslash
            ' IndexOf gives -1 and Substring(0) keeps the whole string.
            TrueName = TrueName.Substring(TrueName.IndexOf("\") + 1)
            Dim UserSource As New SQLDMO.User
            UserSource.Login = srvEvent.TrueLogin
            UserSource.Name = TrueName
            ' The connecting login becomes a database user and a member of the Market_Client role.
            srvEvent.Databases(BaseName).Users.Add(UserSource)
            srvEvent.Databases(BaseName).DatabaseRoles.Item("Market_Client").AddMember(UserSource.Name)

            'Вставляем сохранненных пользователей
            For i = 1 To srvEvent.Logins.Count
                ' Only Windows-user logins saved in subList are added back. A failing Users.Add,
                ' for example for the current login already added above, is swallowed so AddMember
                ' is still attempted.
                If srvEvent.Logins.Item(i).Type = SQLDMO_LOGIN_TYPE.SQLDMOLogin_NTUser AndAlso subList.Contains(srvEvent.Logins(i).Name) Then
                    Try
                        Dim LoginN As String = srvEvent.Logins.Item(i).Name
                        Dim UserS As New SQLDMO.User
                        UserS.Login = LoginN
                        UserS.Name = LoginN.Substring(LoginN.IndexOf("\") + 1)
                        Try
                            srvEvent.Databases(BaseName).Users.Add(UserS)
                        Catch
                        End Try
                        srvEvent.Databases(BaseName).DatabaseRoles.Item("Market_Client").AddMember(UserS.Name)
                    Catch
                    End Try
                End If
            Next
        Catch ex As Exception
            ' Reached only by errors outside the inner Try blocks; the method still goes on to set
            ' the owner and the recovery model.
            Me.ErrorBox("Ошибка проверки и простановки пользователей базы данных.", ex)
        End Try

        'Setting db owner
        Utils.SetOwnerDBToService(srvEvent, BaseName)

        Try
            Dim TrueNameLocal As String = srvEvent.TrueLogin
            ' Strips the domain as above and doubles single quotes so the name fits in the SQL
            ' string literal. Any failure of this update is ignored.
            TrueNameLocal = TrueNameLocal.Substring(TrueNameLocal.IndexOf("\") + 1)
            srvEvent.Databases(BaseName).ExecuteImmediate("UPDATE    Пользователи SET  Администратор = 1  WHERE     ([Имя пользователя] = '" _
                                                        & TrueNameLocal.Replace("'", "''") & "')")
        Catch
        End Try

        ' With the checkbox cleared, a stored procedure in the restored database is run and its
        ' errors are ignored; the recovery model is set to Full afterwards in either case.
        If Not Me.cbRestoreIntegrations.Checked Then
            Try
                srvEvent.Databases(BaseName).ExecuteImmediate("exec Отключение_служб_обмена")
            Catch

            End Try
        End If

        'Возвращаем блядскую FULL модель восстановления
        CType(srvEvent.Databases(BaseName).DBOption, DBOption2).RecoveryModel = _
            SQLDMO_RECOVERY_TYPE.SQLDMORecovery_Full
        srvEvent = Nothing

        Cursor.Current = Cursors.Default
        ' Assumes the owner form is of type menu; rebuilding its list makes the restored database
        ' visible there.
        CType(Owner, menu).BuildBasesList()

        Me.InfoBox("База {0} успешно восстановлена.", Me.baseNameComboBox.Text)

    End Sub

    ''' <summary>
    ''' If Connect fails the form closes before the list is filled; otherwise the list is built and
    ''' "Market" is selected when that database is listed.
    ''' </summary>
    Private Sub restore_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        sqlServer.LoginSecure = True

        Try
            sqlServer.Connect(System.Environment.MachineName)
        Catch ex As Exception
            Me.ErrorBox("Не получилось подключится к SQL серверу", ex)
            Me.Close()
            Exit Sub
        End Try

        Обновление_списка_баз()

        baseNameComboBox.SelectedItem = "Market"

    End Sub

    Private Sub База_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles baseNameComboBox.SelectedIndexChanged

    End Sub


    ''' <summary>
    ''' The initial directory is looked up only while it is empty. Cancelling leaves both grids
    ''' unchanged.
    ''' </summary>
    Private Sub bakFileBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bakFileBrowseButton.Click

        If String.IsNullOrEmpty(bakOpenFileDialog.InitialDirectory) Then bakOpenFileDialog.InitialDirectory = Utils.FindDirectoryPathOnRoot("market\archive", "bak")

        If bakOpenFileDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

        bakFileNameTextBox.Text = bakOpenFileDialog.FileName

        ' Both grids are cleared so the refill starts at row 0, which the fill methods and the
        ' restore address by fixed index.
        Me.bakTrnDataGridView.Rows.Clear()
        Me.mdfLdfFilePathDataGridView.Rows.Clear()

        FillBakTrn()
        FillMdfLdf()
    End Sub

    ''' <summary>
    ''' Puts the chosen full backup in row 0, then collects the .trn files in its folder and appends
    ''' only those that form an unbroken LSN chain starting from the full backup's CheckpointLsn.
    ''' </summary>
    Private Sub FillBakTrn()
        Dim tmpBakTrnList As List(Of BakFileInfo)

        Dim bakLastLSN As String

        Dim i, k, j, MaxRowIndex As Integer

        Dim restorePar As New SQLDMO.Restore
        Dim ColCount As Integer

        Dim fullBackupCheckpointLsn As String = String.Empty

        'Причесываем...
        On Error GoTo 0
        restorePar.Action = SQLDMO.SQLDMO_RESTORE_TYPE.SQLDMORestore_Database
        restorePar.Files = "[" & bakFileNameTextBox.Text & "]"

        ' ReadBackupHeader returns one row per backup set, so exactly one row is required and
        ' every value is read from row 1.
        Dim myResult As SQLDMO.QueryResults = restorePar.ReadBackupHeader(sqlServer)
        If myResult.Rows = 0 Then
            Me.WarningBox("Не удалось прочитать заголовок, скорей всего файл не является резервной копией SQL базы")
            restorePar = Nothing
            Exit Sub
        ElseIf myResult.Rows > 1 Then
            Me.WarningBox("Файл содержит более одной копии! Восстановление в данной версии программы невозможно.")
            restorePar = Nothing
            Exit Sub
        End If

        Me.bakTrnDataGridView.Rows.Add()
        Me.bakTrnDataGridView.Item(3, 0).Value = bakFileNameTextBox.Text
        Me.bakTrnDataGridView.Item(0, 0).Value = ImageList2.Images(0)
        Me.bakTrnDataGridView.Item(1, 0).Value = ImageList2.Images(4)

        For ColCount = 1 To myResult.Columns
            Select Case myResult.ColumnName(ColCount)
                Case "BackupType"
                    ' BackupType 1 is required here; log files are checked for type 2 below.
                    If Not myResult.GetColumnLong(1, ColCount) = 1 Then
                        Me.WarningBox("Файл {0} не является полной копией базы.", bakFileNameTextBox.Text)
                        restorePar = Nothing
                        Exit Sub
                    End If
                Case "BackupFinishDate"
                    bakTrnDataGridView.Item(2, 0).Value = myResult.GetColumnString(1, ColCount)
                Case "BackupSize"
                    ' Bytes divided by 1,000,000: 52,000,000 bytes is shown as "52 Мб".
                    bakTrnDataGridView.Item(4, 0).Value = CStr((myResult.GetColumnLong(1, ColCount) / 1000000)) & " Мб"
                Case "FirstLsn"
                    bakTrnDataGridView.Item(5, 0).Value = myResult.GetColumnString(1, ColCount)
                Case "LastLsn"
                    bakTrnDataGridView.Item(6, 0).Value = myResult.GetColumnString(1, ColCount)
                Case "CheckpointLsn"
                    ' Holds the full backup's CheckpointLsn, used
                    ' to find the first log.
                    fullBackupCheckpointLsn = myResult.GetColumnString(1, ColCount)
            End Select
        Next
        myResult = Nothing

        'Проверяем файлы транзакций а при помощи системных средств
        Dim trnList() As String = System.IO.Directory.GetFiles(Utils.GetParentDirectoryFrom(bakFileNameTextBox.Text), "*.trn")

        'Заносим в массив информацию по журналам транзакций (хотя бы один период должен покрываться файлом бекапа базы, иначе - в...)
        tmpBakTrnList = New List(Of BakFileInfo)
        ' Only files whose timestamp is not earlier than the .bak file's are read as candidate
        ' logs.
        For i = 0 To trnList.Length - 1
            If FileDateTime(trnList(i)) >= FileDateTime(bakFileNameTextBox.Text) Then
                restorePar.Action = SQLDMO.SQLDMO_RESTORE_TYPE.SQLDMORestore_Database
                restorePar.Files = "[" & trnList(i) & "]"

                Dim myBakResult As SQLDMO.QueryResults = restorePar.ReadBackupHeader(sqlServer)
                ' For a log file with several backup sets, Yes skips that file and No aborts,
                ' leaving only row 0 in the grid.
                If myBakResult.Rows > 1 Then
                    If Me.AskBoxYesNo("Файл журнала транзакции содержит более одной копии!" & vbCrLf & trnList(i) & vbCrLf & "Попробовать пропустить его?") = Windows.Forms.DialogResult.Yes Then
                        Continue For
                    Else
                        restorePar = Nothing
                        Exit Sub
                    End If
                End If
                Dim locFileName As String = trnList(i)
                Dim locFinishDate As String = String.Empty
                Dim locBackupSize As String = String.Empty
                Dim locFirstLsn As String = String.Empty
                Dim locLastLsn As String = String.Empty
                Dim locCheckPointLsn As String = String.Empty
                For j = 1 To myBakResult.Columns
                    Select Case myBakResult.ColumnName(j)
                        Case "BackupType"
                            If Not myBakResult.GetColumnLong(1, j) = 2 Then
                                Me.WarningBox("Файл {0} не является резервной копией журнала транзакций.", trnList(i))
                                restorePar = Nothing
                                Exit Sub
                            End If
                        Case "BackupFinishDate"
                            locFinishDate = myBakResult.GetColumnString(1, j)
                        Case "BackupSize"
                            locBackupSize = (myBakResult.GetColumnLong(1, j) / 1000000).ToString & " Мб"
                        Case "FirstLsn"
                            locFirstLsn = myBakResult.GetColumnString(1, j)
                        Case "LastLsn"
                            locLastLsn = myBakResult.GetColumnString(1, j)
                        Case "CheckpointLsn"
                            locCheckPointLsn = myBakResult.GetColumnString(1, j)
                    End Select
                Next
                ' Only FileName, BackupSize, FinishDate, FirstLsn and LastLsn are read back from
                ' these entries below.
                tmpBakTrnList.Add(New BakFileInfo(False, String.Empty, locFileName, locBackupSize, locFinishDate, locFirstLsn, locLastLsn, locCheckPointLsn, String.Empty, String.Empty))

                myBakResult = Nothing
            End If
        Next

        'Если была хоть одна транзакция, то она должна быть применена только если выполняется условие
        'bakLastLSN >= firstLsn бакЛога и < lastLsn бакЛога
        'Добавляем и удаляем запись из списка файла транзакций
        bakLastLSN = String.Empty
        ' Finds the first log whose FirstLsn..LastLsn range contains the checkpoint, compared as
        ' strings. Example: FirstLsn "100", LastLsn "300", checkpoint "200" matches and sets
        ' bakLastLSN to "300". After Exit For, i still indexes the match used below.
        For i = 0 To tmpBakTrnList.Count - 1
            If tmpBakTrnList(i).FirstLsn <= fullBackupCheckpointLsn AndAlso tmpBakTrnList(i).LastLsn >= fullBackupCheckpointLsn Then
                bakLastLSN = tmpBakTrnList(i).LastLsn
                Exit For
            End If
        Next
        k = 1
        ' With no match bakLastLSN stays empty, so no log row is added and the loop below finds
        ' nothing to chain.
        If Not String.IsNullOrEmpty(bakLastLSN) Then
            Me.bakTrnDataGridView.Rows.Add()
            Me.bakTrnDataGridView.Item(0, k).Value = ImageList2.Images(1)
            Me.bakTrnDataGridView.Item(2, k).Value = tmpBakTrnList(i).FinishDate
            Me.bakTrnDataGridView.Item(3, k).Value = tmpBakTrnList(i).FileName
            Me.bakTrnDataGridView.Item(4, k).Value = tmpBakTrnList(i).BackupSize
            Me.bakTrnDataGridView.Item(5, k).Value = tmpBakTrnList(i).FirstLsn
            Me.bakTrnDataGridView.Item(6, k).Value = tmpBakTrnList(i).LastLsn
            bakLastLSN = tmpBakTrnList(i).LastLsn
            tmpBakTrnList.RemoveAt(i)
            k = k + 1
        End If

        ' Bounds the loop to at most the starting count of passes, so a gap in the chain ends it
        ' instead of looping forever.
        MaxRowIndex = tmpBakTrnList.Count
        'Пробегаемся по списку журналов транзакций
        While tmpBakTrnList.Count <> 0 And MaxRowIndex <> 0
            ' Each pass appends at most one log whose FirstLsn equals the previous LastLsn. Exit
            ' For right after Remove is needed because changing the list ends the For Each.
            ' Example: A(300→400) then B(400→500) take two passes.
            For Each BakTrn As BakFileInfo In tmpBakTrnList
                If BakTrn.FirstLsn = bakLastLSN Then
                    'Вставляем новое значение в грид и удаляем в массиве запись
                    Me.bakTrnDataGridView.Rows.Add()
                    Me.bakTrnDataGridView.Item(0, k).Value = ImageList2.Images(1)
                    Me.bakTrnDataGridView.Item(2, k).Value = BakTrn.FinishDate
                    Me.bakTrnDataGridView.Item(3, k).Value = BakTrn.FileName
                    Me.bakTrnDataGridView.Item(4, k).Value = BakTrn.BackupSize
                    Me.bakTrnDataGridView.Item(5, k).Value = BakTrn.FirstLsn
                    Me.bakTrnDataGridView.Item(6, k).Value = BakTrn.LastLsn
                    bakLastLSN = BakTrn.LastLsn
                    tmpBakTrnList.Remove(BakTrn)
                    k = k + 1
                    Exit For
                End If
            Next
            MaxRowIndex = MaxRowIndex - 1
        End While

        restorePar = Nothing
    End Sub

    ''' <summary>
    ''' Refills the list from the 1-based Databases collection, skipping the system and
    ''' report-server databases.
    ''' </summary>
    Private Sub Обновление_списка_баз()
        Me.baseNameComboBox.Items.Clear()
        For i As Integer = 1 To sqlServer.Databases.Count
            If sqlServer.Databases(i).Name <> "msdb" AndAlso sqlServer.Databases(i).Name <> "master" AndAlso sqlServer.Databases(i).Name <> "model" AndAlso sqlServer.Databases(i).Name <> "tempdb" _
            AndAlso sqlServer.Databases(i).Name <> "ReportServer" _
            AndAlso sqlServer.Databases(i).Name <> "ReportServerTempDB" Then
                Me.baseNameComboBox.Items.Add(sqlServer.Databases(i).Name.ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills file-grid rows 0 and 1 with a logical name and a physical path. For an existing target
    ''' database they come from its sysfiles; otherwise they come from RESTORE FILELISTONLY on the
    ''' chosen backup. sdi becomes non-empty only when the target exists, and that is what skips the
    ''' fallback.
    ''' </summary>
    Public Sub FillMdfLdf()
        Dim i As Integer
        Dim sdi As String

        Dim srvEvent As New SQLDMO.SQLServer
        Dim restoreEvent As New SQLDMO.Restore

        Dim srvConnection As New SqlConnection
        Dim srvCommand As New SqlCommand
        Dim srvReader As SqlDataReader
        Dim sqlstr As String

        srvConnection.ConnectionString = "Data Source=" & System.Environment.MachineName & ";Initial Catalog=master;Integrated Security=True"
        srvConnection.Open()
        srvCommand.Connection = srvConnection

        Cursor.Current = Cursors.WaitCursor

        srvEvent.LoginSecure = True
        srvEvent.Connect(System.Environment.MachineName)

        'Выбираем пути такскать из ранее существующей базы мэркета...
        If Not srvEvent.Issysadmin Then
            Me.WarningBox("Восстановление разрешено только администраторам.")
            srvEvent = Nothing
            Cursor.Current = Cursors.Default
            Exit Sub
        End If

        sdi = String.Empty

        For i = 1 To srvEvent.Databases.Count
            If srvEvent.Databases(i).Name = BaseName Then
                sdi = Utils.AddSlashToPath(CType(srvEvent.Databases(i), SQLDMO.Database2).PrimaryFilePath)

                ' Brackets the name and doubles any "]" so it is a valid delimited identifier in
                ' the three-part names below.
                Dim quotedBase As String = "[" & BaseName.Replace("]", "]]") & "]"
                sqlstr = _
                    "SELECT " & quotedBase & "..sysfiles.name, " & quotedBase & "..sysfiles.filename" & _
                    " FROM " & quotedBase & "..sysfiles"
                srvCommand.CommandText = sqlstr
                srvReader = srvCommand.ExecuteReader()
                ' Only the first two rows returned are used, filling grid rows 0 and 1 in that
                ' order.
                If srvReader.Read Then
                    Me.mdfLdfFilePathDataGridView.Rows.Add()
                    Me.mdfLdfFilePathDataGridView.Item(0, 0).Value = Trim(srvReader.GetString(0))
                    Me.mdfLdfFilePathDataGridView.Item(1, 0).Value = Trim(srvReader.GetString(1))
                    sdi = Trim(srvReader.GetString(0))
                End If
                If srvReader.Read Then
                    Me.mdfLdfFilePathDataGridView.Rows.Add()
                    Me.mdfLdfFilePathDataGridView.Item(0, 1).Value = Trim(srvReader.GetString(0))
                    Me.mdfLdfFilePathDataGridView.Item(1, 1).Value = Trim(srvReader.GetString(1))
                End If
                srvReader.Close()
                srvReader = Nothing
            End If
        Next

        If String.IsNullOrEmpty(sdi) Then
            ' The backup path is passed as a parameter. FILELISTONLY returns LogicalName and
            ' PhysicalName as its first two columns, so the grid shows the paths stored in the
            ' backup.
            sqlstr = "Restore FILELISTONLY "
            sqlstr = sqlstr & " FROM DISK = @bakFile"
            srvCommand.CommandText = sqlstr
            srvCommand.Parameters.AddWithValue("@bakFile", bakFileNameTextBox.Text)
            srvReader = srvCommand.ExecuteReader()
            If srvReader.Read Then
                Me.mdfLdfFilePathDataGridView.Rows.Add()
                Me.mdfLdfFilePathDataGridView.Item(0, 0).Value = Trim(srvReader.GetString(0))
                Me.mdfLdfFilePathDataGridView.Item(1, 0).Value = Trim(srvReader.GetString(1))
            End If
            If srvReader.Read Then
                Me.mdfLdfFilePathDataGridView.Rows.Add()
                Me.mdfLdfFilePathDataGridView.Item(0, 1).Value = Trim(srvReader.GetString(0))
                Me.mdfLdfFilePathDataGridView.Item(1, 1).Value = Trim(srvReader.GetString(1))
            End If
            srvReader = Nothing
        End If

        srvConnection.Close()
        srvConnection.Dispose()

        srvEvent.DisConnect()
        srvEvent.Close()
        srvCommand.Dispose()
    End Sub
    ''' <summary>
    ''' Called during the synchronous SQLRestore; DoEvents lets the bar repaint while the restore
    ''' runs.
    ''' </summary>
    Private Sub restoreEvent_PercentComplete(ByVal Message As String, ByVal Percent As Int32) Handles restoreEvent.PercentComplete
        restoreDbProgressBar.Value = Percent
        Application.DoEvents()
    End Sub
End Class
