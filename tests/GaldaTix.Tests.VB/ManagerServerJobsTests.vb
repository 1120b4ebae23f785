Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports Xunit

''' <summary>
''' Задания Менеджера над сервером на замене SQL Server (stubs/SqlServer): пользователи SQL и анализ загрузки
''' (узлы дерева "Сервер SQL"), первоначальное восстановление баз; результат проверяется на сервере и в файлах.
''' </summary>
<Trait("Category", "SqlServer")>
Public Class ManagerServerJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Reflection flags covering both public and non-public instance members, so the protected
    ''' handlers OnMouseClick and OnKeyUp, the form's menu item fields and the bwRestoreBakFiles
    ''' property can all be reached.
    ''' </summary>
    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    ''' <summary>
    ''' Created when the test class is built, with an 8-hex-digit suffix for this instance; it holds
    ''' the analysis file, the backup archive and the Mono registry, and Dispose deletes it with
    ''' everything in it.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ManagerServer_" & Guid.NewGuid().ToString("N").Substring(0, 8))).FullName
    ''' <summary>
    ''' Names of every database NewBase created; Dispose passes each to DropBase, which skips a name
    ''' whose database no longer exists (DB_ID is null).
    ''' </summary>
    Private ReadOnly bases As New List(Of String)
    ''' <summary>
    ''' Set only by OpenServerPanel, so Dispose disposes it only in tests that opened the panel.
    ''' </summary>
    Private manager As GaldaTix.MarketManager.menu

    ''' <summary>
    ''' Order matters: the manager is disposed first, then the bases are dropped (DropBase clears
    ''' the connection pools and forces single user), and only then is the folder removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If manager IsNot Nothing Then manager.Dispose()
        bases.ForEach(AddressOf ManagerHost.DropBase)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Новая база из затравки Маркет (удаляется после теста).</summary>
    Private Function NewBase(ByVal prefix As String) As String
        ' The name is recorded before CREATE runs, so a base made by a failed test is still
        ' dropped; e.g. prefix "Пользователи" gives "Пользователи_" followed by 8 hex digits.
        bases.Add(prefix & "_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        ' CREATE DATABASE takes no parameter for the name, so it is bracketed into the text; the
        ' name holds only the prefix, an underscore and hex digits.
        ManagerHost.Sql("master", "CREATE DATABASE [" & bases.Last() & "]")
        Return bases.Last()
    End Function

    ''' <summary>Главное окно, как его показывает второй запуск программы, и щелчок по узлу сервера: открытая справа панель.</summary>
    Private Function OpenServerPanel(ByVal nodeName As String) As Form
        ' The menu form depends on GV being set up in this domain before it is created.
        Assert.True(GV.IsInitialized)
        manager = New GaldaTix.MarketManager.menu
        manager.Show()
        manager.StartupNextInstanceHandler(Nothing, Nothing)
        ' Control searches all nested controls and requires exactly one match; Single throws on
        ' none or several.
        Dim tree As TreeView = Control(Of TreeView)(manager, "trvMenu")
        ' Tree nodes are looked up by key: the "Server" root, then the child named nodeName
        ' ("Users" or "Analysis").
        Dim node As TreeNode = tree.Nodes("Server").Nodes(nodeName)
        ' EnsureVisible scrolls the node into view so that its Bounds give real coordinates for
        ' the click below.
        node.EnsureVisible()
        ' The click lands 5 px inside the node's left edge at half its height; e.g. Top 40 and
        ' Height 17 give y = 40 + 17 \ 2 = 48.
        GetType(Control).GetMethod("OnMouseClick", NP).Invoke(tree, New Object() {New MouseEventArgs(MouseButtons.Left, 1, node.Bounds.Left + 5, node.Bounds.Top + node.Bounds.Height \ 2, 0)})
        ' The panel is taken as the last form the menu owns, i.e. the one the click opened.
        Return manager.OwnedForms.Last()
    End Function

    Private Shared Function Control(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub UsersAddsLoginGivesItDatabasesAndRemovesIt()
        ' The new base must show up as a column of the users grid.
        Dim base As String = NewBase("Пользователи")
        ' Учетная запись этой машины, выбранная в диалоге "Добавить" (ее список дает замена WMI, stubs/Management).
        Dim user As String = "nobody"
        ' The login carries the domain while the database user checked below is the bare "nobody".
        Dim login As String = Environment.UserDomainName & "\" & user
        ' Answer for the first modal window, the Add dialog: clearing the selection first leaves
        ' only the chosen account selected when addButton is clicked.
        Dim pick As Action(Of Form) =
            Sub(dialog)
                Dim accounts As DataGridView = Control(Of DataGridView)(dialog, "usersDataGridView")
                accounts.ClearSelection()
                accounts.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = user).Selected = True
                Control(Of Button)(dialog, "addButton").PerformClick()
            End Sub
        ' The queued answers go to the first two modal windows in the order they appear; any later
        ' modal window with no handler is closed and recorded as Nothing, which AssertAllAnswered
        ' rejects.
        Using answers As New ModalAnswers(pick, ModalAnswers.Yes)
            Dim form As Form = OpenServerPanel("Users")
            Assert.IsType(Of Users)(form)
            Dim grid As DataGridView = Control(Of DataGridView)(form, "usersDbDataGridView")
            Assert.Contains(base, grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.Name))

            ' PerformClick returns only after the modal Add dialog is answered, because the forms
            ' timer still ticks inside the modal loop.
            Control(Of Button)(form, "addUserButton").PerformClick()
            Dim row As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = login)
            ' isntuser = 1 checks that the login was created as a Windows login.
            Assert.Equal(1, ManagerHost.Sql("master", "SELECT COUNT(*) FROM master.dbo.syslogins WHERE name = @login AND isntuser = 1", New SqlParameter("@login", login)))

            ' Ticking the cell in the base's column grants access at once; the next two queries
            ' check the Market_Client membership and the [Пользователи] row.
            row.Cells(base).Value = True
            Assert.Equal(user, ManagerHost.Sql(base, "SELECT u.name FROM sysusers u JOIN sysmembers m ON m.memberuid = u.uid JOIN sysusers r ON r.uid = m.groupuid AND r.name = N'Market_Client' WHERE SUSER_SNAME(u.sid) = @login", New SqlParameter("@login", login)))
            Assert.Equal(1, ManagerHost.Sql(base, "SELECT COUNT(*) FROM [Пользователи] WHERE [Имя пользователя] = @user", New SqlParameter("@user", user)))

            ' The selection is cleared so removeUserButton acts on this single row only.
            grid.ClearSelection()
            grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = login).Selected = True
            Control(Of Button)(form, "removeUserButton").PerformClick()
            Assert.DoesNotContain(login, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
            ' Removal drops both the server login and the database user.
            Assert.Equal(0, ManagerHost.Sql("master", "SELECT COUNT(*) FROM master.dbo.syslogins WHERE name = @login", New SqlParameter("@login", login)))
            Assert.Equal(0, ManagerHost.Sql(base, "SELECT COUNT(*) FROM sysusers WHERE name = @user", New SqlParameter("@user", user)))

            ' Свой вход (под ним идет менеджер) не удаляется: предупреждение, вход остается.
            Dim own As String = Environment.UserDomainName & "\" & Environment.UserName
            ' The own login, under which the manager runs, must be listed in the grid for Single
            ' to succeed.
            grid.ClearSelection()
            grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = own).Selected = True
            Control(Of Button)(form, "removeUserButton").PerformClick()
            ' Shown holds a message box's own text (read from msgbox_text), not its caption.
            Assert.Equal("Нельзя удалять своего пользователя так как доступ к серверу будет закрыт.", answers.Shown.Last())
            Assert.Equal(1, ManagerHost.Sql("master", "SELECT COUNT(*) FROM master.dbo.syslogins WHERE name = @login", New SqlParameter("@login", own)))
            ' Passes only if both queued answers were used and no extra window had to be closed.
            answers.AssertAllAnswered()
        End Using
    End Sub

    <Fact>
    Public Sub AnalysisMeasuresLoadRanksItAndSavesAndLoadsTheMeasurement()
        ' The same file is used by the save dialog and then by the load dialog.
        Dim analysisFile As String = Path.Combine(folder, "анализ.azd")
        ' A busy loop of 20000 steps, so the batch takes longer on the server CPU than the 30 ms
        ' criterion.
        Dim load As String = "DECLARE @Шаг int SET @Шаг = 0 WHILE @Шаг < 20000 SET @Шаг = @Шаг + 1"
        ' Counts protocol rows whose text is exactly the load batch.
        Dim protocol As Func(Of Object) = Function() ManagerHost.Sql("Market", "SELECT COUNT(*) FROM [Протокол загрузки сервера] WHERE [Текст] = @load", New SqlParameter("@load", load))
        ' Answers for three modal windows in order: a file name, Yes, and the same file name
        ' again.
        Using answers As New ModalAnswers(ModalAnswers.FileName(analysisFile), ModalAnswers.Yes, ModalAnswers.FileName(analysisFile))
            Dim form As Form = OpenServerPanel("Analysis")
            Assert.IsType(Of SqlServerAnalysis.AnalysisForm)(form)
            ' clearButton empties the protocol table (the check after the second clear relies on
            ' it), so the count of 1 below comes from this run only.
            Control(Of Button)(form, "clearButton").PerformClick()
            Control(Of Button)(form, "startButton").PerformClick()
            ' Когда протоколирование на сервере идет, нагрузка от другой программы: пакет, занявший процессор сервера
            ' дольше критериев (30 мс).
            Assert.True(ManagerHost.Wait(Function() CInt(ManagerHost.Sql("Market", "SELECT COUNT(*) FROM [Протоколирование] WHERE [Вид] = N'ЦП'")) = 1, 10))
            ' Runs over the test's own connection, not the manager's.
            ManagerHost.Sql("Market", load)
            Dim loaded As Date = Date.Now
            Assert.True(ManagerHost.Wait(Function() CInt(protocol()) = 1, 30), "Пакет не попал в протокол загрузки")
            ' Измерение идет и после пакета (время последнего отсчета на форме — секундами).
            Assert.True(ManagerHost.Wait(Function() Date.ParseExact(Control(Of TextBox)(form, "stopTimeTextBox").Text, "MM.dd.yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) > loaded.AddSeconds(1), 30))
            Control(Of Button)(form, "stopButton").PerformClick()
            Dim grid = Control(Of C1.Win.C1FlexGrid.C1FlexGrid)(form, "analysisGrid")
            Dim ranking As DataTable = CType(grid.DataSource, DataTable)
            ' The ranking must hold exactly one row for the batch text, with a count of 1.
            Dim row As DataRow = ranking.Rows.Cast(Of DataRow)().Single(Function(r) CStr(r("Операция")) = load)
            Assert.Equal(1, row("Количество"))
            Assert.True(CInt(row("Суммарное процессорное время")) >= 30)

            ' Menu items are not in Controls, so Item reads the form's field by name.
            Item(form, "saveDataToolStripMenuItem").PerformClick()
            Control(Of Button)(form, "clearButton").PerformClick()
            Assert.Equal(0, protocol())
            Item(form, "loadDataToolStripMenuItem").PerformClick()
            Assert.Equal(1, protocol())
            ' Rows are compared value by value through ItemArray, so the loaded ranking must match
            ' the saved one in content and order.
            Assert.Equal(ranking.Rows.Cast(Of DataRow)().Select(Function(r) r.ItemArray), CType(grid.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) r.ItemArray))

            ' Рейтинг блокировок за то же измерение (по времени: блокировок не было).
            Control(Of CheckBox)(form, "locksCheckBox").Checked = True
            ' Only the column set of the locks ranking is checked, since no locks occurred.
            Assert.Equal({"Время", "Операция", "Пользователь", "Компьютер", "Блокирующий процесс", "Ожидание, ms"},
                         CType(grid.DataSource, DataTable).Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
            answers.AssertAllAnswered()
        End Using
    End Sub

    <Fact>
    Public Sub FirstRunRestoreFindsBackupsInCheckedFoldersAndRestoresThemWithTheirLogs()
        Dim base As String = NewBase("Первый_запуск")
        ' The archive folder is named after the base and sits under folder/archive, the folder
        ' that gets checked in the restore window.
        Dim archive As String = Directory.CreateDirectory(Path.Combine(folder, "archive", base)).FullName
        ' Копии с другого сервера: владелец базы — не тот, кто ее восстанавливает.
        ManagerHost.Sql("master", "ALTER DATABASE [" & base & "] SET RECOVERY FULL")
        ' Run inside the base, sp_changedbowner makes sa the owner, unlike the login that later
        ' restores it.
        ManagerHost.Sql(base, "EXEC sp_changedbowner N'sa'")
        ' One row goes into the full backup and one only into the log backup, so both rows at the
        ' end prove that the log was restored too.
        ManagerHost.Sql(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (N'из копии')")
        ManagerHost.Sql("master", "BACKUP DATABASE [" & base & "] TO DISK = @file", New SqlParameter("@file", Path.Combine(archive, base & "_db.BAK")))
        ManagerHost.Sql(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (N'из журнала')")
        ManagerHost.Sql("master", "BACKUP LOG [" & base & "] TO DISK = @file", New SqlParameter("@file", Path.Combine(archive, base & "_tlog.trn")))
        ' The base is dropped so that only the restore can bring it back.
        ManagerHost.DropBase(base)

        ' App.Main в своем домене: свои GV и реестр Mono (машинный раздел в папке теста).
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(folder, "registry"))
        ' The registry variable is set before App.Main runs and cleared in Finally, because
        ' environment variables are shared by the whole process.
        Dim domain As AppDomain = AppDomain.CreateDomain("App.Main", Nothing, New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(App).Assembly.Location)})
        Try
            ' Strings pass between the domains through SetData and GetData; DoCallBack runs the
            ' shared method inside the new domain.
            domain.SetData("folder", Path.Combine(folder, "archive"))
            domain.DoCallBack(AddressOf StartWithRunRestore)
            ' error is set only by the catch inside the restore answer and carries the full
            ' exception text.
            Assert.True(domain.GetData("error") Is Nothing, CStr(domain.GetData("error")))
            ' Expected windows in order: the restore window, the next-run question answered No,
            ' and the startup error answered OK.
            Assert.Equal({"Маркет менеджер - Поиск и восстановление баз", "Запустить процесс восстановления при следующем запуске?", "Ошибка запуска" & vbCrLf & "Доступ к GV после вызова Done"}, CType(domain.GetData("shown"), String()))
            ' App.Main is expected to reset the RunRestore flag to 0.
            Assert.Equal(0, domain.GetData("RunRestore"))
        Finally
            ' Unloading in Finally frees the domain even when an assertion fails.
            AppDomain.Unload(domain)
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Nothing)
        End Try
        ' Both rows count only if the full backup and the log were restored.
        Assert.Equal(2, ManagerHost.Sql(base, "SELECT COUNT(*) FROM [Пользователи] WHERE [Имя пользователя] IN (N'из копии', N'из журнала')"))
        ' Пользователи обновлены: текущий вход (тот же, что у теста) — пользователь базы в роли Market_Client.
        Assert.Equal(1, ManagerHost.Sql(base, "SELECT COUNT(*) FROM sysusers u JOIN sysmembers m ON m.memberuid = u.uid JOIN sysusers r ON r.uid = m.groupuid AND r.name = N'Market_Client' WHERE SUSER_SNAME(u.sid) = SUSER_SNAME()"))
    End Sub

    ''' <summary>
    ''' Установщик просит восстановить базы при первом запуске (RunRestore), App.Main открывает окно восстановления:
    ''' в нем отмечается папка, находятся копии, отмечается журнал (с ним и его копия базы), базы восстанавливаются.
    ''' Окно программы в задание не входит: GV уже закрыт, и App.Main после восстановления заканчивается ошибкой запуска.
    ''' </summary>
    Private Shared Sub StartWithRunRestore()
        ' Written to the Mono registry under folder/registry, taken from MONO_REGISTRY_PATH.
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\galdatix")
            key.SetValue("RunRestore", 1)
        End Using
        ' Closing GV first leads App.Main to the startup error that the third queued answer
        ' closes.
        GV.Done()
        ' Answer for the first modal window, the restore window; everything runs inside it and
        ' ends by closing it.
        Dim restore As Action(Of Form) =
            Sub(f)
                Try
                    Dim tree As TreeView = Control(Of TreeView)(f, "trvFoldersChoose")
                    Dim node As TreeNode = tree.Nodes(0)
                    Dim target As String = CStr(AppDomain.CurrentDomain.GetData("folder"))
                    ' Папки открываются от корня (диски здесь — точки монтирования) до отмечаемой, как это делает пользователь.
                    Dim fullName As Func(Of TreeNode, String) = Function(n) CStr(n.GetType().GetProperty("FullName").GetValue(n)).TrimEnd("/"c) & "/"
                    ' Each pass expands the node and moves to its deepest child whose path with a
                    ' trailing slash starts target plus "/"; e.g. target /tmp/x/archive goes /
                    ' then /tmp/ then /tmp/x/ then /tmp/x/archive/, and the slash keeps a sibling
                    ' like /tmp/x2/ from matching. Last throws if no child fits.
                    Do
                        node.Expand()
                        node = node.Nodes.Cast(Of TreeNode)().Where(Function(n) (target & "/").StartsWith(fullName(n))).OrderBy(Function(n) fullName(n).Length).Last()
                    Loop Until fullName(node) = target & "/"
                    tree.SelectedNode = node
                    ' Space is delivered through OnKeyUp to check the selected folder as a
                    ' keypress would.
                    GetType(Control).GetMethod("OnKeyUp", NP).Invoke(tree, New Object() {New KeyEventArgs(Keys.Space)})
                    Control(Of Button)(f, "btnSearch").PerformClick()
                    ' The search is done once btnRestore is enabled, waiting up to 60 seconds.
                    Assert.True(ManagerHost.Wait(Function() Control(Of Button)(f, "btnRestore").Enabled, 60))
                    Dim grid As DataGridView = Control(Of DataGridView)(f, "grvFoundBases")
                    ' One row for the .BAK copy and one for the .trn log.
                    Assert.Equal(2, grid.Rows.Count)
                    ' The indexer takes (column, row): this ticks column 1 of the second row, the
                    ' log.
                    grid(1, 1).Value = True
                    Control(Of Button)(f, "btnRestore").PerformClick()
                    ' bwRestoreBakFiles is read through reflection; the restore is done once the
                    ' worker is no longer busy.
                    Assert.True(ManagerHost.Wait(Function() Not CType(f.GetType().GetProperty("bwRestoreBakFiles", NP).GetValue(f), System.ComponentModel.BackgroundWorker).IsBusy, 60))
                Catch ex As Exception
                    ' Ошибка проверки в окне передается тесту, окно закрывается.
                    AppDomain.CurrentDomain.SetData("error", ex.ToString())
                End Try
                ' Outside the Try, so the window is closed even after a failed check.
                Control(Of Button)(f, "btnExit").PerformClick()
            End Sub
        Using answers As New ModalAnswers(restore, Sub(f) f.DialogResult = DialogResult.No, Sub(f) f.DialogResult = DialogResult.OK)
            App.Main()
            ' Shown is copied to an array for the call to SetData.
            AppDomain.CurrentDomain.SetData("shown", answers.Shown.ToArray())
        End Using
        ' Read after App.Main returns, to see what it left in the flag.
        Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("software\galdatix")
            AppDomain.CurrentDomain.SetData("RunRestore", key.GetValue("RunRestore"))
        End Using
    End Sub

    ''' <summary>
    ''' Reads a field of the form by name through reflection, public or not, and casts it to a
    ''' ToolStripItem.
    ''' </summary>
    Private Shared Function Item(ByVal form As Form, ByVal name As String) As ToolStripItem
        Return CType(form.GetType().GetField(name, NP).GetValue(form), ToolStripItem)
    End Function

End Class
