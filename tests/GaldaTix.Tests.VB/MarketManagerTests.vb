Imports System.IO
Imports System.Windows.Forms
Imports GaldaTix.MarketService.Remoting
Imports GaldaTix.Remoting.MarketBackup.Client
Imports GaldaTix.Utils
Imports GaldaTix.MarketManager
Imports Xunit

''' <summary>
''' Менеджер на замене SQL Server (stubs/SqlServer, ее запускает test.sh).
''' </summary>
<Trait("Category", "SqlServer")>
Public Class MarketManagerTests

    ''' <summary>
    ''' A uniquely named database is created before the window opens so the tree has to list what
    ''' the server holds now, not a fixed set; the Try/Finally drops it even when an assertion
    ''' fails.
    ''' </summary>
    <Fact>
    Public Sub MenuShowsServerWithItsDatabases()
        ' "N" formats the GUID as 32 hex digits without hyphens, so the name is the prefix plus
        ' eight hex characters, for example "Менеджер_3f2a9c1b", and repeated runs on the same
        ' server do not collide.
        Dim added As String = "Менеджер_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The name holds only the prefix and hex digits, so splicing it between square brackets
        ' needs no escaping.
        ManagerHost.Sql("master", "CREATE DATABASE [" & added & "]")
        Try
            ' Как App.Main: службы резервирования (GV), затем главное окно; Load строит дерево сервера.
            Assert.True(GV.IsInitialized)
            ' The tree is built in Load, so the form must be shown before any node is read; Using
            ' disposes it before the Finally drops the base.
            Using f As New GaldaTix.MarketManager.menu
                f.Show()
                ' Find with searchAllChildren True searches nested containers, and (0) throws if
                ' no control has that name; Nodes("Server") looks the node up by key, not by text.
                Dim server As TreeNode = CType(f.Controls.Find("trvMenu", True)(0), TreeView).Nodes("Server")
                Assert.Equal(1, server.ImageIndex)
                Dim bases As New List(Of String)
                ' Database nodes are read from the "Bases" child of the server node, and their
                ' names come from Tag rather than the displayed text.
                For Each node As TreeNode In server.Nodes("Bases").Nodes
                    bases.Add(CStr(node.Tag))
                Next
                Assert.Contains("Market", bases)
                Assert.Contains(added, bases)
                ' The system database master must be filtered out, while both the shared "Market"
                ' base and the one just created must appear.
                Assert.DoesNotContain("master", bases)
            End Using
        Finally
            ' Runs whether or not the assertions passed, so a failed run leaves no extra database
            ' behind.
            ManagerHost.DropBase(added)
        End Try
    End Sub

End Class

''' <summary>
''' Службы хоста, их события, планы резервирования и значок в трее из окон менеджера, на хосте со службами
''' MarketBackup и LordaDor (ManagerHost) и замене SQL Server.
''' </summary>
<Trait("Category", "SqlServer")>
Public Class MarketManagerServicesTests
    Implements IClassFixture(Of ManagerHost)

    ''' <summary>
    ''' xUnit builds one ManagerHost for the whole class through IClassFixture and passes it to
    ''' every test's constructor, so all tests below share the same host and its services.
    ''' </summary>
    Private ReadOnly host As ManagerHost

    Public Sub New(ByVal host As ManagerHost)
        Me.host = host
    End Sub

    <Fact>
    Public Sub ServicesPanelListsStartsStopsAndSavesPropertiesThroughTheHost()
        Dim config As IServiceConfig = host.Service("MarketBackup").ServiceConfig
        ' Built from config before the form changes anything; the Finally writes its three values
        ' back so the other tests in the class see the original start type and failure settings.
        Dim saved As New ServiceConfigLocal(config)
        Try
            ' Как Menu.OpenRightForm("Services").
            Using f As New ServicesForm
                f.Show()
                ' Single throws when the service is missing or listed twice, so a duplicate row
                ' also fails the test.
                Dim item = f.servicesListView.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "MarketBackup")
                ' Columns in order: name, state, start type, description.
                Assert.Equal({"MarketBackup", "Работает", "Авто", "Резервное копирование базы Маркета"}, item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(i) i.Text))
                ' The stop, start and restart buttons act on the selected row, so the row must be
                ' selected first.
                item.Selected = True
                f.stopServiceButton.PerformClick()
                Assert.Equal("Остановлена", item.SubItems(1).Text)
                ' The row text and the host's own view of the service are checked separately, so a
                ' list that changes without the service stopping is caught.
                Assert.False(ManagerHost.Running(host.Service("MarketBackup")))
                f.startServiceButton.PerformClick()
                Assert.Equal("Работает", item.SubItems(1).Text)
                f.restartServiceButton.PerformClick()
                ' Restart is pressed while the service runs and must leave it running.
                Assert.True(ManagerHost.Running(host.Service("MarketBackup")))

                f.refreshServicesToolStripMenuItem.PerformClick()
                ' The row is looked up again after the refresh so the later selection and the
                ' start type check use the row present after it.
                item = f.servicesListView.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "MarketBackup")
                Assert.Contains("LordaDor", f.servicesListView.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))

                ' Свойства: тип запуска и действие при сбое с задержкой, сохраненные хостом в services.config.
                item.Selected = True
                ' Set inside the dialog callback and read only after the dialog has returned.
                Dim delayEnabled As Boolean
                Using answers As New ModalAnswers(
                        Sub(form)
                            Dim p = DirectCast(form, ServicePropertiesForm)
                            p.startTypeComboBox.SelectedValue = ServiceStartType.Manual
                            p.firstFailureActionComboBox.SelectedValue = ServiceFailureAction.Restart
                            delayEnabled = p.restartDelayNumericUpDown.Enabled
                            p.restartDelayNumericUpDown.Value = 5
                            p.changeConfigButton.PerformClick()
                        End Sub, ModalAnswers.Yes)
                    ' The properties dialog and the confirmation after it are modal, so the
                    ' answers are queued before the click; AssertAllAnswered fails the test if any
                    ' queued answer was left unused.
                    f.propertiesServiceToolStripMenuItem.PerformClick()
                    answers.AssertAllAnswered()
                End Using
                Assert.True(delayEnabled)
                ' The start type column must show the new value once the dialog closes, without a
                ' refresh.
                Assert.Equal("Вручную", item.SubItems(2).Text)
            End Using
            ' The file is read after the form is disposed; the entry is picked by ServiceTypeName
            ' and Single fails if the service appears twice.
            Dim saving = XDocument.Load(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldaTix", "MarketService", "services.config")).
                Descendants("Service").Single(Function(e) e.Element("ServiceTypeName").Value = "GaldaTix.MarketBackup.Service")
            ' Values compare as element text: the enum names and the delay as "5".
            Assert.Equal({"Manual", "Restart", "5"}, {"StartType", "FirstFailureAction", "RestartDelay"}.Select(Function(n) saving.Element(n).Value))
        Finally
            ' Restores in Finally so a failure halfway through still leaves MarketBackup with its
            ' former start type, failure action and delay.
            config.StartType = saved.StartType
            config.FirstFailureAction = saved.FirstFailureAction
            config.RestartDelay = saved.RestartDelay
        End Try
    End Sub

    <Fact>
    Public Sub EventsTabListsTheServicesEntriesWithDetailsAndNavigation()
        Using f As New ServicesForm
            f.Show()
            ' The events grid is read only after its tab is selected.
            f.servicesTabControl.SelectedTab = f.eventsTabPage
            Dim grid = f.eventsDataGridView
            ' DirectCast throws if the rows are bound to anything other than EventEntryProxy.
            Dim entries = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, EventEntryProxy)).ToList()
            ' Службы LordaDor и MarketBackup пишут о запуске в журнал под своими именами.
            Dim started = entries.FindIndex(Function(e) e.EventSource = "LordaDor" AndAlso e.EventMessage = "Служба запущена.")
            ' The failure message joins every entry as "source: message", so a missing entry shows
            ' what the log did contain.
            Assert.True(started >= 0, String.Join(" | ", entries.Select(Function(e) e.EventSource & ": " & e.EventMessage)))
            Assert.Contains(entries, Function(e) e.EventSource = "MarketBackup" AndAlso e.EventMessage = "Служба запущена.")
            ' The image column is found by DataPropertyName because its header is the empty
            ' string.
            Assert.Equal(String.Empty, grid.Columns.Cast(Of DataGridViewColumn)().Single(Function(c) c.DataPropertyName = "ImageType").HeaderText)

            ' Setting the current cell in row started decides which entry the properties form
            ' opens on.
            grid.CurrentCell = grid.Rows(started).Cells(1)
            f.eventPropertiesToolStripMenuItem.PerformClick()
            ' The properties form is owned by ServicesForm, and Single requires exactly one such
            ' form.
            Dim details = f.OwnedForms.OfType(Of EventEntryPropertiesForm)().Single()
            Assert.Equal({"LordaDor", "Служба запущена.", "Уведомление"}, {details.sourceTextBox.Text, details.messageTextBox.Text, details.eventTypeTextBox.Text})
            ' The neighbour is the row below when started is 0, else the row above, e.g. started =
            ' 3 gives other = 2 via upButton; started = 0 needs at least two rows.
            Dim other = If(started = 0, started + 1, started - 1)
            If started = 0 Then details.downButton.PerformClick() Else details.upButton.PerformClick()
            Assert.Equal(entries(other).EventMessage, details.messageTextBox.Text)
            ' Moving in the details form must also move the grid selection to the same bound
            ' entry.
            Assert.Same(entries(other), grid.SelectedRows(0).DataBoundItem)

            ' Закрытая пользователем форма только прячется и открывается снова.
            details.Close()
            Assert.False(details.IsDisposed)
            f.eventPropertiesToolStripMenuItem.PerformClick()
            Assert.True(details.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub BackupPlansNewChangeSaveAsOpenAndDeleteTellTheService()
        Dim plans As String = Path.GetDirectoryName(Configs.MarketBackup.ServiceConfig.ConfigPath)
        ' One GUID fragment gives both names, so the plan and its copy never clash with other
        ' runs.
        Dim name As String = "План " & Guid.NewGuid().ToString("N").Substring(0, 8), copy As String = name & " копия"
        Dim baseName As String = "База " & name
        ' The saved copy goes to the temp directory under a different name, so opening it shows
        ' that loading replaces the plan for the same base.
        Dim copyFile As String = Path.Combine(Path.GetTempPath(), copy & ".mbk")
        Dim schedule As New Schedule(New ScheduleTime(23, 59), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay)
        Try
            ' PlanDatabasesForm is owned by a shown form; the MarketBackupService client is used
            ' only to ask which backup jobs the service holds.
            Using owner As New Form, f As New PlanDatabasesForm, service As New MarketBackupService
                owner.Show()
                owner.AddOwnedForm(f)
                f.Show()
                ' Captures the database the new plan dialog proposes before the callback
                ' overwrites it.
                Dim preferred As String = Nothing
                Using answers As New ModalAnswers(
                        Sub(form)
                            Dim p = DirectCast(form, PlanForm)
                            preferred = p.databaseNameComboBox.Text
                            p.namePlanTextBox.Text = name
                            p.databaseNameComboBox.Text = baseName
                            p.directoryForBakTextBox.Text = Path.GetTempPath()
                            p.planScheduleControl.Schedule = schedule
                            ' ValidateChildren commits the typed fields before the create button
                            ' is pressed.
                            p.ValidateChildren()
                            p.createOrChangeButton.PerformClick()
                        End Sub, ModalAnswers.Yes, ModalAnswers.Yes)
                    f.newPlanButton.PerformClick()
                    answers.AssertAllAnswered()
                End Using
                ' With GALDATIX_TEST_BASE unset, If yields "Market"; the comparison ignores case.
                Assert.Equal(If(Environment.GetEnvironmentVariable("GALDATIX_TEST_BASE"), "Market"), preferred, StringComparer.OrdinalIgnoreCase)
                Dim job = service.GetBackupJob(name)
                Assert.Equal(baseName, job.Plan.BaseName)
                ' Schedule is compared with its own = operator against the plan file written to
                ' the plans directory.
                Assert.True(schedule = New BackupPlan(Path.Combine(plans, name & ".mbk")).Schedule)

                ' Plans are found by name in the first cell; Single fails if the name is shown
                ' twice.
                Dim row = f.plansDataGridView.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = name)
                f.plansDataGridView.CurrentCell = row.Cells(0)
                Using answers As New ModalAnswers(
                        Sub(form)
                            Dim p = DirectCast(form, PlanForm)
                            p.transactionLogPeriodNumericUpDown.Value = 15
                            p.ValidateChildren()
                            p.createOrChangeButton.PerformClick()
                        End Sub, ModalAnswers.Yes, ModalAnswers.Yes)
                    f.changePlanButton.PerformClick()
                    answers.AssertAllAnswered()
                End Using
                ' The 15 entered in the dialog must reach the service as Plan.LogMin.
                Assert.Equal(15, service.GetBackupJob(name).Plan.LogMin)

                ' "Сохранить как" в файл с другим именем, затем "Загрузить" его: он заменяет план той же базы.
                Using answers As New ModalAnswers(ModalAnswers.FileName(copyFile))
                    f.saveAsPlanToolStripMenuItem.PerformClick()
                    answers.AssertAllAnswered()
                End Using
                Using answers As New ModalAnswers(ModalAnswers.FileName(copyFile), ModalAnswers.Yes)
                    f.openPlanToolStripMenuItem.PerformClick()
                    answers.AssertAllAnswered()
                End Using
                ' Opening the copy replaces the plan of the same base: the old file and its job
                ' are gone and the job under the copy's name keeps the LogMin of 15.
                Assert.False(File.Exists(Path.Combine(plans, name & ".mbk")))
                Assert.Null(service.GetBackupJob(name))
                Assert.Equal(15, service.GetBackupJob(copy).Plan.LogMin)

                row = f.plansDataGridView.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = copy)
                f.plansDataGridView.CurrentCell = row.Cells(0)
                ' Deleting needs one confirmation; afterwards both the file and the job must be
                ' gone.
                Using answers As New ModalAnswers(ModalAnswers.Yes)
                    f.deletePlanButton.PerformClick()
                    answers.AssertAllAnswered()
                End Using
                Assert.False(File.Exists(Path.Combine(plans, copy & ".mbk")))
                Assert.Null(service.GetBackupJob(copy))
            End Using
        Finally
            ' All three files are deleted even after a failure; File.Delete does not throw for a
            ' file that is not there.
            For Each file As String In {Path.Combine(plans, name & ".mbk"), Path.Combine(plans, copy & ".mbk"), copyFile}
                ' The loop variable file hides the File class in case-insensitive VB, so the class
                ' is named in full.
                System.IO.File.Delete(file)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub TrayStartsAndStopsTheBackupServiceShowsItsStateAndAbout()
        Using f As New GaldaTix.MarketManager.menu
            ' Load запускает службу резервирования, если она остановлена; значок показывает ее состояние.
            f.Show()
            ' _notifyIcon is not public and is read by reflection; if it is renamed GetProperty
            ' returns Nothing and GetValue throws.
            Dim icon = DirectCast(GetType(GaldaTix.MarketManager.menu).GetProperty("_notifyIcon", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), NotifyIcon)
            ' Icon text and menu state are polled through ManagerHost.Wait with a limit of 30
            ' instead of being asserted at once.
            Assert.True(ManagerHost.Wait(Function() icon.Text = "Служба сохранения запущена" AndAlso f.StopMenuItem.Enabled, 30))

            f.StopMenuItem.PerformClick()
            ' The host's service state is checked right after the click, while the icon and menu
            ' are awaited.
            Assert.False(ManagerHost.Running(host.Service("MarketBackup")))
            Assert.True(ManagerHost.Wait(Function() icon.Text = "Служба сохранения остановлена" AndAlso f.StartMenuItem.Enabled, 30))

            f.StartMenuItem.PerformClick()
            Assert.True(ManagerHost.Running(host.Service("MarketBackup")))
            ' While the service runs the start item must be disabled.
            Assert.True(ManagerHost.Wait(Function() icon.Text = "Служба сохранения запущена" AndAlso Not f.StartMenuItem.Enabled, 30))

            Dim about As String = Nothing
            ' The callback reads the About text and sets DialogResult to OK, which closes the
            ' modal dialog.
            Using answers As New ModalAnswers(Sub(form)
                                                  about = DirectCast(form, About).aboutTextBox.Text
                                                  form.DialogResult = DialogResult.OK
                                              End Sub)
                ' OnMouseClick is protected on Control, so a left click at (10, 10) on Panel1 is
                ' raised by reflection to open About.
                GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                    Invoke(f.Panel1, {New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0)})
                answers.AssertAllAnswered()
            End Using
            ' About must show the entry assembly's version as text.
            Assert.Contains(Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString(), about)
        End Using
    End Sub

End Class
