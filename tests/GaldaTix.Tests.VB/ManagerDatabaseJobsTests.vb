Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports GaldaTix.Utils.Db
Imports Xunit

''' <summary>
''' Задания Менеджера над базами на замене SQL Server (stubs/SqlServer): каждое запускается из окна Менеджера, как
''' его запускает пользователь, на своей базе; результат проверяется на сервере и в файлах.
''' </summary>
<Trait("Category", "SqlServer")>
Public Class ManagerDatabaseJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Includes non-public instance members, so the protected OnMouseClick and OnMouseDown of
    ''' Control and OnItemClicked of ToolStrip can be invoked.
    ''' </summary>
    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder. The eight
    ''' characters from a Guid keep folder names apart between runs.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ManagerJobs_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    ''' <summary>
    ''' Each test records here the bases and logins it makes, so Dispose removes them even after a
    ''' failed assertion.
    ''' </summary>
    Private ReadOnly bases As New List(Of String), logins As New List(Of String)
    Private manager As GaldaTix.MarketManager.menu

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' The order matters. The manager window goes first, then the bases, some of whose data files
    ''' live in the folder, then the logins. The folder is deleted last, once nothing uses its
    ''' files.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If manager IsNot Nothing Then manager.Dispose()
        bases.ForEach(AddressOf ManagerHost.DropBase)
        For Each login As String In logins
            ' Logins are recorded before they are created, so a test that stopped early may leave
            ' a name with no login. The SUSER_SID check skips such names. DROP LOGIN takes no
            ' variable, so the name is joined into dynamic SQL inside EXEC.
            ManagerHost.Sql("master", "IF SUSER_SID(@login) IS NOT NULL EXEC (N'DROP LOGIN [' + @login + N']')", New SqlParameter("@login", login))
        Next
        Directory.Delete(folder, True)
    End Sub

#Region "Помощники"

    ''' <summary>Новая база из затравки Маркет (удаляется после теста).</summary>
    Private Function NewBase(ByVal prefix As String) As String
        Dim base As String = prefix & "_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Recorded before CREATE DATABASE runs, so cleanup covers a base whose creation went
        ' wrong.
        bases.Add(base)
        ManagerHost.Sql("master", "CREATE DATABASE [" & base & "]")
        Return base
    End Function

    ''' <summary>Главное окно, как его загружает App.Main и показывает второй запуск программы.</summary>
    Private Function OpenManager() As GaldaTix.MarketManager.menu
        ' The manager window can only be built once GV has been initialized.
        Assert.True(GV.IsInitialized)
        ' Kept in the field so that Dispose closes the window.
        manager = New GaldaTix.MarketManager.menu
        manager.Show()
        manager.StartupNextInstanceHandler(Nothing, Nothing)
        Return manager
    End Function

    Private Function Tree() As TreeView
        Return manager.trvMenu
    End Function

    Private Function BaseNode(ByVal base As String) As TreeNode
        ' Base nodes are matched by Tag, not by text. Single fails the test if the base is listed
        ' zero times or more than once.
        Return Tree().Nodes("Server").Nodes("Bases").Nodes.Cast(Of TreeNode)().Single(Function(n) CStr(n.Tag) = base)
    End Function

    Private Shared Sub Raise(ByVal target As Object, ByVal method As String, ByVal e As EventArgs)
        ' Calls a protected On method of Control by reflection, so the control runs its own
        ' handling as if the event came from the mouse.
        GetType(Control).GetMethod(method, NP).Invoke(target, New Object() {e})
    End Sub

    ''' <summary>Щелчок мышью по узлу дерева; открытая справа панель.</summary>
    Private Function ClickNode(Of T As Form)(ByVal node As TreeNode) As T
        ' EnsureVisible makes Bounds real. The point sits 5 pixels inside the node's left edge at
        ' half its height, so a hit test lands on the node.
        node.EnsureVisible()
        Dim center As New Drawing.Point(node.Bounds.Left + 5, node.Bounds.Top + node.Bounds.Height \ 2)
        Raise(Tree(), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, center.X, center.Y, 0))
        ' The panel opened by the click is the manager's last owned form, and it must be of type
        ' T.
        Return Assert.IsType(Of T)(manager.OwnedForms.LastOrDefault())
    End Function

    ''' <summary>Пункт контекстного меню узла (правая кнопка мыши на узле); открытая справа панель.</summary>
    Private Function ContextItem(Of T As Form)(ByVal node As TreeNode, ByVal text As String) As T
        node.EnsureVisible()
        Dim point As New Drawing.Point(node.Bounds.Left + 5, node.Bounds.Top + 2)
        ' A right button press comes first, so the tree's own mouse handling sees the node before
        ' the menu is used.
        Raise(Tree(), "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, point.X, point.Y, 0))
        Dim strip As ContextMenuStrip = Tree().ContextMenuStrip
        strip.Show(Tree(), point)
        Dim item As ToolStripItem = strip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = text)
        ' Raises the strip's ItemClicked rather than the item's Click, so handlers attached to the
        ' strip receive the item.
        GetType(ToolStrip).GetMethod("OnItemClicked", NP).Invoke(strip, New Object() {New ToolStripItemClickedEventArgs(item)})
        Return Assert.IsType(Of T)(manager.OwnedForms.LastOrDefault())
    End Function

#End Region

    <Fact>
    Public Sub PropertiesShowTheDatabaseWithItsFreeSpace()
        Dim base As String = NewBase("Свойства")
        OpenManager()
        Dim node As TreeNode = BaseNode(base)
        ' The child nodes of a base, in this exact order.
        Assert.Equal({"Сохранить", "Отключить", "Выполнить скрипт", "Обмен с КПК", "Обмен с ""ST-Чикаго""", "Обмен с ""ВЕДК""", "Веб магазины", "Схемы обмена"},
                     node.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())

        Dim box As RichTextBox = ClickNode(Of BaseInfo)(node).infoRichTextBox
        Dim info As String = box.Text
        ' Каждое свойство на своей строке (RichTextBox в Mono не переносит строку по одному Chr(13)).
        Assert.Equal({"База данных", "Местонахождение", "Дата создания", "Owner", "Размер", "Статус", "Доступно Мб"},
                     box.Lines.Where(Function(l) l <> "").Select(Function(l) l.Split({" -- "}, StringSplitOptions.None)(0)).ToArray())
        ' Matching 0 followed by whitespace rejects a longer number such as 01. The free space
        ' must start with a digit.
        Assert.Contains("База данных -- " & base, info)
        Assert.Matches("Статус -- 0\s", info)
        Assert.Matches("Доступно Мб -- \d", info)
    End Sub

    <Fact>
    Public Sub BackupFromContextMenuWritesRestorableFileAndCopiesIt()
        Dim base As String = NewBase("Сохранение")
        ' Written before the backup so the row can be found again in the restored copy.
        ManagerHost.Sql(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (N'до копии')")
        OpenManager()
        Dim bakFile As String = Path.Combine(folder, base & ".BAK")
        Dim copyFile As String = Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "съемный")).FullName, base & ".BAK")

        Dim form As BackupDbForm = ContextItem(Of BackupDbForm)(BaseNode(base), "Сохранить")
        form.txtBakFileName.Text = bakFile
        form.cbxSaveToRemovable.Checked = True
        ' Съемного диска здесь нет: форма копирования копирует своим же обработчиком в папку.
        Using answers As New ModalAnswers(Sub(f) DirectCast(f, SaveBackupForm).bwrCopy.RunWorkerAsync(copyFile), ModalAnswers.Yes)
            ' Starts the backup. AssertAllAnswered then checks that both queued answers were used.
            form.btnDone.PerformClick()
            answers.AssertAllAnswered()
            Assert.Equal({"Сохранение базы на съемный носитель", "Файл сохранен."}, answers.Shown)
        End Using

        Assert.Equal(100, form.prbBak.Value)
        ' The copy made by the copy form's own worker must match the backup byte for byte.
        Assert.Equal(File.ReadAllBytes(bakFile), File.ReadAllBytes(copyFile))
        Dim restored As String = base & "_копия"
        ' Recorded so that Dispose drops the restored copy too.
        bases.Add(restored)
        ' The source base still uses its files, so the logical files, named base and base_log, are
        ' moved to new files in the test folder.
        ManagerHost.Sql("master", "RESTORE DATABASE [" & restored & "] FROM DISK = @file WITH MOVE @data TO @dataFile, MOVE @log TO @logFile",
            New SqlParameter("@file", bakFile), New SqlParameter("@data", base), New SqlParameter("@dataFile", Path.Combine(folder, "копия.mdf")),
            New SqlParameter("@log", base & "_log"), New SqlParameter("@logFile", Path.Combine(folder, "копия_log.ldf")))
        Assert.Equal("до копии", ManagerHost.Sql(restored, "SELECT [Имя пользователя] FROM [Пользователи]"))
    End Sub

    <Fact>
    Public Sub DetachListsConnectionsDisconnectsThemAndDetaches()
        Dim base As String = NewBase("Отключение")
        OpenManager()
        Dim connections As New List(Of SqlConnection)
        For Each computer As String In {"PC1", "PC2", "PC3"}
            ' With pooling off, each connection is its own server session that really ends.
            ' WorkstationID sets the computer name the grid shows.
            Dim builder As New SqlConnectionStringBuilder(DbUtils.CreateServiceConnectionString(base)) With {.WorkstationID = computer, .Pooling = False}
            connections.Add(New SqlConnection(builder.ConnectionString))
            connections.Last().Open()
        Next
        ' PC3 работает с таблицами (открыта транзакция): его не отключают.
        connections(2).ExecuteNonQuery("BEGIN TRANSACTION UPDATE [Пользователи] SET [Администратор] = 0")
        ' Подключения с других компьютеров (с этой машины в базу заходит и сам менеджер).
        Dim computers As Func(Of DataGridView, String()) = Function(g) g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).Where(Function(x) x.StartsWith("PC")).OrderBy(Function(x) x).ToArray()

        Dim form As DetachDbForm = ContextItem(Of DetachDbForm)(BaseNode(base), "Отключить")
        Dim grid As DataGridView = form.connectionsDataGridView
        Assert.Equal({"PC1", "PC2", "PC3"}, computers(grid))
        Using answers As New ModalAnswers(ModalAnswers.Yes, ModalAnswers.Yes, ModalAnswers.Yes)
            grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = "PC2").Selected = True
            ' Only the selected PC2 is disconnected, and the grid is refreshed without it.
            form.disconnectUserToolStripMenuItem.PerformClick()
            Assert.Equal({"PC1", "PC3"}, computers(grid))

            form.resetAllConnectionsButton.PerformClick()
            Assert.Equal({"PC3"}, computers(grid))
            ' PC3 is still connected, so this detach fails with the second recorded message.
            form.detachDatabaseButton.PerformClick()

            ' Once the rollback is done PC3 holds no transaction, so the reset drops it and the
            ' next detach succeeds.
            connections(2).ExecuteNonQuery("ROLLBACK TRANSACTION")
            form.resetAllConnectionsButton.PerformClick()
            form.detachDatabaseButton.PerformClick()
            answers.AssertAllAnswered()
            Assert.Matches("^Пользователь .+ отключен\.$", answers.Shown(0))
            Assert.Equal({"Остались активные подключения к базе", "База успешно отключена"}, answers.Shown.Skip(1))
        End Using
        Assert.Equal(0, ManagerHost.Sql("master", "SELECT COUNT(*) FROM master.dbo.sysdatabases WHERE name = @base", New SqlParameter("@base", base)))
        ' The detached base is gone from the server and from the tree.
        Assert.DoesNotContain(base, Tree().Nodes("Server").Nodes("Bases").Nodes.Cast(Of TreeNode)().Select(Function(n) CStr(n.Tag)))
        connections.ForEach(Sub(c) c.Dispose())
    End Sub

    <Fact>
    Public Sub ScriptRunsOnTheDatabaseAndIsLoadedAndSavedAsFile()
        Dim base As String = NewBase("Скрипт")
        OpenManager()
        Dim scriptFile As String = Path.Combine(folder, "скрипт.sql"), savedFile As String = Path.Combine(folder, "сохранен.sql")
        ' The script is written in code page 1251, so the Cyrillic literal reaches the base intact
        ' only if Load reads that encoding.
        File.WriteAllText(scriptFile, "CREATE TABLE [Проба] ([Имя] nvarchar(20))" & vbCrLf & "INSERT INTO [Проба] VALUES (N'Кириллица')" & vbCrLf & "SELECT [Имя] FROM [Проба]",
                          Text.Encoding.GetEncoding(1251))

        Dim form As script = ClickNode(Of script)(BaseNode(base).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Выполнить скрипт"))
        ' Answers in order: the file to load, Yes for the run, and the file to save to.
        Using answers As New ModalAnswers(ModalAnswers.FileName(scriptFile), ModalAnswers.Yes, ModalAnswers.FileName(savedFile))
            form.Loads.PerformClick()
            form.execute.PerformClick()
            form.Save.PerformClick()
            answers.AssertAllAnswered()
            Assert.Equal("Скрипт успешно выполнен", answers.Shown(1))
        End Using

        ' The results list holds the header and then the row, with each cell followed by a tab.
        Assert.Equal({"Имя" & vbTab, "Кириллица" & vbTab}, form.queryResults.Items.Cast(Of String)().ToArray())
        Assert.Equal(1, ManagerHost.Sql(base, "SELECT COUNT(*) FROM [Проба]"))
        ' The saved file equals the loaded one byte for byte, so Save writes back in the same
        ' encoding.
        Assert.Equal(File.ReadAllBytes(scriptFile), File.ReadAllBytes(savedFile))
    End Sub

    <Fact>
    Public Sub AttachReadsTheNameFromTheDataFileAndListsTheDatabase()
        Dim base As String = NewBase("Подключение")
        ManagerHost.Sql(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (N'в файле')")
        ' The physical path of the first file of the base, its data file.
        Dim dataFile As String = CStr(ManagerHost.Sql(base, "SELECT filename FROM sysfiles WHERE fileid = 1"))
        ' Detached before the manager opens, so the file is free and the base is not in the tree.
        ManagerHost.Sql("master", "EXEC sp_detach_db @base", New SqlParameter("@base", base))
        OpenManager()

        Dim form As AttachDbForm = ClickNode(Of AttachDbForm)(Tree().Nodes("Server").Nodes("Attach"))
        Using answers As New ModalAnswers(ModalAnswers.FileName(dataFile), ModalAnswers.Yes)
            form.btnOpenMdfFile.PerformClick()
            ' The name is read from the data file and equals the base it came from.
            Assert.Equal(base, form.txtBaseName.Text)
            form.btnDone.PerformClick()
            answers.AssertAllAnswered()
            Assert.Equal("База " & base & " успешно подключена.", answers.Shown(1))
        End Using
        Assert.Equal("в файле", ManagerHost.Sql(base, "SELECT [Имя пользователя] FROM [Пользователи]"))
        ' After the attach the base uses the FULL recovery model.
        Assert.Equal("FULL", ManagerHost.Sql("master", "SELECT recovery_model_desc FROM sys.databases WHERE name = @base", New SqlParameter("@base", base)))
        Assert.NotNull(BaseNode(base))
    End Sub

    <Fact>
    Public Sub RestoreAppliesTheLogChainAndFixesUpUsers()
        Dim base As String = NewBase("Восстановление")
        ' The last eight characters of the base name, its Guid part, make the login unique to this
        ' test.
        Dim cashier As String = Environment.MachineName & "\кассир_" & base.Substring(base.Length - 8)
        logins.Add(cashier)
        ManagerHost.Sql("master", "EXEC (N'CREATE LOGIN [' + @login + N'] FROM WINDOWS')", New SqlParameter("@login", cashier))
        ' Пользователь кассира пока не в роли Market_Client: в нее его ставит восстановление.
        ManagerHost.Sql(base, "EXEC (N'CREATE USER [' + @user + N'] FOR LOGIN [' + @login + N']')",
            New SqlParameter("@login", cashier), New SqlParameter("@user", cashier.Substring(cashier.IndexOf("\") + 1)))
        ' Владелец базы - вход службы, как после подключения или восстановления Менеджером (Utils.SetOwnerDBToService).
        logins.Add("service")
        ' A SQL login with a random password, made the owner of the base on the next line.
        ManagerHost.Sql("master", "EXEC sp_addlogin N'service', @password", New SqlParameter("@password", Guid.NewGuid().ToString()))
        ManagerHost.Sql(base, "EXEC sp_changedbowner N'service'")
        Dim login As String = CStr(ManagerHost.Sql("master", "SELECT SUSER_SNAME()"))
        ' The running login without its domain part becomes an application user. After the restore
        ' it must be an administrator.
        ManagerHost.Sql(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (@name)", New SqlParameter("@name", login.Substring(login.IndexOf("\") + 1)))
        Dim bakFile As String = Path.Combine(folder, base & ".bak")
        ' A full backup, then two log backups, each taken after one more row. The rows журнал 1
        ' and журнал 2 exist only in the logs.
        ManagerHost.Sql("master", "BACKUP DATABASE [" & base & "] TO DISK = @file", New SqlParameter("@file", bakFile))
        For Each log As String In {"1", "2"}
            ManagerHost.Sql(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (@name)", New SqlParameter("@name", "журнал " & log))
            ManagerHost.Sql("master", "BACKUP LOG [" & base & "] TO DISK = @file", New SqlParameter("@file", Path.Combine(folder, base & "_" & log & ".trn")))
        Next
        ' All users are deleted, so only the restore can bring them back.
        ManagerHost.Sql(base, "DELETE FROM [Пользователи]")
        OpenManager()

        Dim form As RestoreDbForm = ClickNode(Of RestoreDbForm)(Tree().Nodes("Server").Nodes("Restore"))
        form.baseNameComboBox.Text = base
        Dim chain As DataGridView = form.bakTrnDataGridView
        Using answers As New ModalAnswers(ModalAnswers.FileName(bakFile), ModalAnswers.Yes, ModalAnswers.Yes, ModalAnswers.Yes)
            form.bakFileBrowseButton.PerformClick()
            ' The chain lists the full backup, then both logs in order, with the path in column 3.
            Assert.Equal({bakFile, Path.Combine(folder, base & "_1.trn"), Path.Combine(folder, base & "_2.trn")}, chain.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(3).Value)))
            ' The current cell is set on the third row, the second log backup.
            chain.CurrentCell = chain.Rows(2).Cells(2)
            form.restoreDbButton.PerformClick()
            answers.AssertAllAnswered()
            Assert.Equal("База " & base & " успешно восстановлена.", answers.Shown.Last())
        End Using

        ' Данные всей цепочки; пользователи с входами Windows снова в базе и в роли Market_Client, восстанавливавший - администратор.
        Assert.Equal(2, ManagerHost.Sql(base, "SELECT COUNT(*) FROM [Пользователи] WHERE [Имя пользователя] LIKE N'журнал _'"))
        For Each user As String In {cashier, login}
            ' Each login, the cashier included, must be mapped to a user in the role
            ' Market_Client.
            Assert.Equal(1, ManagerHost.Sql(base, "SELECT COUNT(*) FROM sysusers u JOIN sysmembers m ON m.memberuid = u.uid JOIN sysusers r ON r.uid = m.groupuid AND r.name = N'Market_Client' WHERE SUSER_SNAME(u.sid) = @login", New SqlParameter("@login", user)))
        Next
        Assert.Equal(True, ManagerHost.Sql(base, "SELECT [Администратор] FROM [Пользователи] WHERE [Имя пользователя] = @name", New SqlParameter("@name", login.Substring(login.IndexOf("\") + 1))))
        ' After the restore the base uses the FULL recovery model.
        Assert.Equal("FULL", ManagerHost.Sql("master", "SELECT recovery_model_desc FROM sys.databases WHERE name = @base", New SqlParameter("@base", base)))
    End Sub

End Class
