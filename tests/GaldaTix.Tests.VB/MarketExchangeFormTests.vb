Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports GaldaTix.Controls.ScheduleEditor
Imports GaldaTix.MarketManager
Imports GaldaTix.Remoting.MarketExchange.Client
Imports GaldaTix.Tests
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Cryptography
Imports Xunit

''' <summary>
''' «Схемы обмена» (MarketExchangeForm и его диалоги) из дерева главного окна на своей базе (ExchangeHost) со службой
''' MarketExchange в хосте: схема создается, меняется, выгружается и загружается сейчас и удаляется; строки в базе и файл выгрузки.
''' </summary>
<Collection("IPC")>
<Trait("Category", "SqlServer")>
Public Class MarketExchangeFormTests

    ''' <summary>
    ''' Drives one exchange schema through its whole life from the main window tree. It is created
    ''' with an export schedule whose dialog sets the export folder. It is then bound to a local
    ''' account whose password is checked, made active with a one-minute export and an import
    ''' schedule, and waited for until the service loads it. Finally it is exported and imported on
    ''' demand, then deleted from the service, the base and the tree.
    ''' </summary>
    <Fact>
    Public Sub SchemaCreatedWithSchedulesActivatedExportedAndImportedNowAndDeletedFromTheTree()
        ' With YesToMessages every message box is answered Yes, so the save and delete
        ' confirmations go through without a handler. Dialogs of a type registered with On are
        ' answered by the lambda given for that type when the form under test shows them.
        Using bases As New ExchangeHost(), answers As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.NewBase("MexForm")
            ' The sync folder is where the seeded input files live. The export folder is a
            ' subfolder of it, created here so the export dialog can be given an existing path.
            Dim sync As String = bases.SyncFolder(base), export As String = Path.Combine(bases.SyncFolder(base), "export")
            Directory.CreateDirectory(export)
            ' The export target holds only a header and is written in code page 1251. The
            ' export-now check later reads the produced file with the same code page.
            File.WriteAllText(Path.Combine(sync, "docs.csv"), "Номер;Партнер;Сумма" & vbCrLf, Encoding.GetEncoding(1251))
            ' The import source is written by File.WriteAllText without an encoding argument,
            ' which produces UTF-8. This matches the 65001 encoding stored on the import schema.
            ' Its single data row supplies the address that the import-now step expects to find
            ' for that INN.
            File.WriteAllText(Path.Combine(sync, "partners.txt"), "Наименование;ИНН;Адрес" & vbLf & "ИП Новый;7701000003;Казань" & vbLf)
            ' The field rows refer to export schema code 1 and the schedule checks expect code 1
            ' too. This relies on the fresh base giving the first inserted schema that code. The
            ' file name column holds the full path of the seeded file.
            ExchangeHost.Execute(base, "INSERT INTO [Схемы экспорта] ([Наименование схемы экспорта], [Наименование файла], [Вид схемы экспорта], [Разделитель]) " &
                "VALUES (N'Документы CSV', @t, N'Экспорт документов в Excel и DBF', ';'); " &
                "INSERT INTO [Поля в схемах экспорта] ([Код схемы экспорта], [Номер поля в таблице], [Поле в Маркете]) VALUES (1, 1, N'Номер документа'); " &
                "INSERT INTO [Поля в схемах экспорта] ([Код схемы экспорта], [Номер поля в таблице], [Поле в Маркете]) VALUES (1, 2, N'Наименование партнера')",
                New SqlParameter("@t", Path.Combine(sync, "docs.csv")))
            ' The three field rows map file columns 1, 2 and 3 to name, INN and address, in the
            ' same order as the header written to the source file.
            ExchangeHost.Execute(base, "INSERT INTO [Схемы импорта] ([Наименование схемы импорта], [Наименование файла], [Операция], [Кодировка]) VALUES (N'Партнеры', @t, N'Партнеры', 65001); " &
                "INSERT INTO [Поля в схемах импорта] ([Код схемы импорта], [Номер поля в таблице], [Поле в Маркете]) VALUES (1, 1, N'Наименование партнера'); " &
                "INSERT INTO [Поля в схемах импорта] ([Код схемы импорта], [Номер поля в таблице], [Поле в Маркете]) VALUES (1, 2, N'ИНН'); " &
                "INSERT INTO [Поля в схемах импорта] ([Код схемы импорта], [Номер поля в таблице], [Поле в Маркете]) VALUES (1, 3, N'Адрес')",
                New SqlParameter("@t", Path.Combine(sync, "partners.txt")))
            ' The service is started only after the schemas are seeded. The later
            ' GetExchangeSchema calls then go to this running instance through the client proxy.
            bases.Start("GaldaTix.MarketExchange.dll")

            ' A new main window instance is created here rather than the My.Forms default one. A
            ' check further down relies on the default instance never having been created.
            Using service As MarketExchangeService = bases.Connect(Function() New MarketExchangeService()), menu As New GaldaTix.MarketManager.menu
                menu.Show()
                ' Walks from the "Bases" node to the child whose Tag is this base name, then to
                ' its exchange-schemas container. Each Single throws if the tree has none or more
                ' than one match, so a changed tree shape fails here.
                Dim container As TreeNode = menu.trvMenu.Nodes.Find("Bases", True).Single().Nodes.Cast(Of TreeNode)().Single(Function(n) CStr(n.Tag) = base).
                    Nodes.Cast(Of TreeNode)().Single(Function(n) n.Name.StartsWith("MarketExchangeSchemas"))

                ' «Добавить Схему обмена...»: расписание выгрузки, в диалоге схем экспорта — папка выгрузки.
                ContextMenu(menu, container, "Добавить Схему обмена...")
                ' The add command opens the schema form non-modally as a form owned by the main
                ' window. At this point it is the only one.
                Dim form As MarketExchangeForm = menu.OwnedForms.OfType(Of MarketExchangeForm)().Single()
                form.schemaNameTextBox.Text = "Документы"
                form.syncFolderPathTextBox.Text = sync
                ' Setting Text from code does not move focus, so the Validating and Validated
                ' handlers would never run. ValidateChildren runs them so the typed name and
                ' folder are taken before saving.
                form.ValidateChildren()
                ' Both handlers are registered before any button is pressed, because the dialogs
                ' only open when the add-schedule click runs. Inside the schedule dialog, the
                ' schema button opens the export schema dialog, which the next handler answers; OK
                ' then stores the schedule.
                answers.On(Of MarketExchangeScheduleForm)(
                    Sub(d)
                        d.ExchangeSchemasButton.PerformClick()
                        d.okButton.PerformClick()
                    End Sub)
                answers.On(Of MarketExchangeExportSchemaForm)(
                    Sub(d)
                        d.ExportPathTextBox.Text = export
                        ' The dialog takes the path in its Leave handling, which only fires on a
                        ' focus change. OnLeave is therefore raised directly through reflection.
                        GetType(Control).GetMethod("OnLeave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(d.ExportPathTextBox, {EventArgs.Empty})
                        d.Button1.PerformClick()
                    End Sub)
                ' PerformClick raises Click only when the button can be selected, that is visible
                ' and enabled. The tab holding the button is selected first for that reason.
                form.exchangeTabControl.SelectedTab = form.exportTabPage
                form.addExportScheduleButton.PerformClick()
                ' The confirmation is answered Yes, the schema is saved and the form closes, which
                ' is why it must be disposed afterwards.
                form.changeButton.PerformClick()
                Assert.True(form.IsDisposed)
                ' The new schema is expected to be saved inactive with the typed sync path. Its
                ' code is read back here for the schedule, tree and service checks.
                Dim id As Integer = CInt(ExchangeHost.Scalar(base, "SELECT [Код схемы] FROM [Схемы Обмена] WHERE [Наименование схемы] = N'Документы' AND [Активная] = 0 AND [Путь к папке синхронизации] = @s",
                    New SqlParameter("@s", sync)))
                ' The saved schedule must point at export schema 1, have the import flag 0, and
                ' keep the period the dialog offered, since this step leaves the schedule itself
                ' untouched.
                Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы Обмена Расписания] WHERE [Код схемы обмена] = @id AND [Код связанной схемы] = 1 AND [Схема импорта] = 0 AND [Период] = 360",
                    New SqlParameter("@id", id)))
                ' The folder typed in the export schema dialog must have been written to the
                ' export schema row itself.
                Assert.Equal(export, ExchangeHost.Scalar(base, "SELECT [Путь] FROM [Схемы экспорта]"))
                ' The tree node added for the schema carries its database code in Tag. The
                ' left-click and delete steps use that node.
                Dim node As TreeNode = container.Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Документы")
                Assert.Equal(id, CInt(node.Tag))
                ' Узел добавило открытое окно, а не второе, скрытое (My.Forms.menu).
                Assert.Null(GaldaTix.MarketManager.My.MyProject.Forms.m_menu)

                ' Пользователь Маркета — местная учетная запись: выбирается в форме, его пароль проверяет вход (PAM), неверный отвергнут.
                Dim user As String = "gtmf" & Guid.NewGuid().ToString("N").Substring(0, 8)
                ' Creates the account without a home directory and with a shell that refuses
                ' logins. Run fails the test if the tool exits non-zero.
                Run("useradd", "-M -s /usr/sbin/nologin " & user, Nothing)
                ' Finally removes the account even when an assertion inside fails.
                Try
                    ' chpasswd reads "name:password" lines from standard input, so the pair is
                    ' passed as input and not as arguments.
                    Run("chpasswd", "", user & ":exchange" & vbLf)
                    ' The UPDATE has no WHERE clause, so every user row gets this name. The user
                    ' combo therefore shows it whichever entry is picked.
                    ExchangeHost.Execute(base, "UPDATE [Пользователи] SET [Имя пользователя] = @u", New SqlParameter("@u", user))
                    ' Both values are set inside the dialog handler and asserted only after the
                    ' combo pick has run that dialog.
                    Dim asked As String = Nothing, wrongRefused As Boolean
                    answers.On(Of UserPasswordForm)(
                        Sub(d)
                            asked = d.userNameLabel.Text
                            ' The wrong password comes first. After OK the dialog must still be
                            ' visible and the last shown message must be the login-check error.
                            ' The correct password then closes the dialog.
                            For Each password As String In {"wrong", "exchange"}
                                ModalAnswers.Find(Of TextBox)(d, "passwordTextBox").Text = password
                                ModalAnswers.Find(Of TextBox)(d, "confirmPasswordTextBox").Text = password
                                d.okButton.PerformClick()
                                If password = "wrong" Then wrongRefused = d.Visible AndAlso answers.Shown.Last().StartsWith("Ошибка проверки входа пользователя")
                            Next
                        End Sub)

                    ' Схема включается с выбранным пользователем, расписание меняется на каждую минуту: служба ее загружает.
                    OpenRightForm(menu, node)
                    ' The earlier form can still be listed among the owned forms after it has
                    ' closed, so only the one that is not disposed is taken.
                    form = menu.OwnedForms.OfType(Of MarketExchangeForm)().Single(Function(f) Not f.IsDisposed)
                    ' Picking the first user is what shows the password dialog answered above. The
                    ' captured name and refusal can only be asserted after this line.
                    ModalAnswers.Pick(form.marketUserComboBox, 0)
                    Assert.Equal(user, asked)
                    Assert.True(wrongRefused)
                    form.exchangeActiveCheckBox.Checked = True
                    form.exchangeTabControl.SelectedTab = form.exportTabPage
                    answers.On(Of MarketExchangeScheduleForm)(
                        Sub(d)
                            ' Per the section comment this is a once-a-minute schedule running
                            ' every day. The database check below expects period 1 for the export
                            ' schedule.
                            d.exchangeScheduleControl.Schedule = New Schedule(New ScheduleTime(1), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay)
                            d.ValidateChildren()
                            d.okButton.PerformClick()
                        End Sub)
                    ' The edit button acts on the selected grid row, so the only export schedule
                    ' is selected before clicking.
                    form.ExportSchedulesDataGridView.Rows(0).Selected = True
                    form.editExportScheduleButton.PerformClick()
                    ' This handler answers the schedule dialog opened by adding an import
                    ' schedule, accepting its defaults.
                    answers.On(Of MarketExchangeScheduleForm)(Sub(d) d.okButton.PerformClick())
                    form.exchangeTabControl.SelectedTab = form.importTabPage
                    form.addImportScheduleButton.PerformClick()
                    form.changeButton.PerformClick()
                    Assert.True(form.IsDisposed)
                    ' Joins schema and schedules to check in one query that the schema is now
                    ' active and its export schedule has period 1.
                    Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы Обмена] s JOIN [Схемы Обмена Расписания] r ON r.[Код схемы обмена] = s.[Код схемы] " &
                        "WHERE s.[Активная] = 1 AND r.[Период] = 1 AND r.[Схема импорта] = 0"))
                    ' The import schedule keeps the dialog's default period and links to import
                    ' schema 1.
                    Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы Обмена Расписания] WHERE [Схема импорта] = 1 AND [Код связанной схемы] = 1 AND [Период] = 5"))
                    ' The key column holds the password encrypted with CryptData. Decrypting it
                    ' must give back the password that passed the login check.
                    Assert.Equal("exchange", New CryptData(DirectCast(ExchangeHost.Scalar(base, "SELECT [Ключ пользователя] FROM [Схемы Обмена] WHERE [Код пользователя] = 1"), Byte())).DecryptString())
                    ' Wait polls the predicate until it holds or the limit of 30 passes. It
                    ' returns whether the service picked up the saved active schema.
                    Assert.True(ManagerHost.Wait(Function() service.GetExchangeSchema(base, id) IsNot Nothing, 30))

                    ' «Экспортировать сейчас» по выбранному расписанию, затем время последнего обмена.
                    OpenRightForm(menu, node)
                    form = menu.OwnedForms.OfType(Of MarketExchangeForm)().Single(Function(f) Not f.IsDisposed)
                    form.exchangeTabControl.SelectedTab = form.exportTabPage
                    form.ExportSchedulesDataGridView.Rows(0).Selected = True
                    ' Exports the selected schedule at once. The last message must be the success
                    ' text, and the export folder must then hold exactly one file.
                    form.exportNowButton.PerformClick()
                    Assert.Equal("Экспорт выполнен.", answers.Shown.Last())
                    ' The expected document row comes from the base's own data, since this test
                    ' seeds no documents. The file is read in the same code page as the seeded
                    ' target.
                    Assert.Contains("Р-1;Магазин у дома & Ко", File.ReadAllText(Directory.GetFiles(export).Single(), Encoding.GetEncoding(1251)))
                    ' The last-export label is filled asynchronously, so it is polled instead of
                    ' read once.
                    Assert.True(ManagerHost.Wait(Function() form.lastExportTimeLabel.Text <> "", 15))
                    form.exchangeTabControl.SelectedTab = form.importTabPage
                    form.ImportSchedulesDataGridView.Rows(0).Selected = True
                    ' Imports now from the seeded text file. The partner row's address is then
                    ' looked up by the INN written in that file.
                    form.importNowButton.PerformClick()
                    Assert.Equal("Импорт выполнен.", answers.Shown.Last())
                    Assert.Equal("Казань", ExchangeHost.Scalar(base, "SELECT [Адрес] FROM [Партнеры] WHERE [ИНН] = '7701000003'"))
                Finally
                    Run("userdel", user, Nothing)
                End Try

                ' «Удалить»: схема уходит из службы, из базы и из дерева.
                ContextMenu(menu, node, "Удалить")
                Assert.Equal(0, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы Обмена]"))
                Assert.Equal(0, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы Обмена Расписания]"))
                Assert.Null(service.GetExchangeSchema(base, id))
                Assert.DoesNotContain(node, container.Nodes.Cast(Of TreeNode)())
            End Using
            ' Called after the service and the main window are disposed, once every dialog the
            ' scenario opens has had its chance to appear.
            answers.AssertAllAnswered()
        End Using
    End Sub

    ''' <summary>
    ''' Relinks an existing schedule to a different export schema while leaving its timing as it
    ''' was, and checks the new link is saved. It also checks that the last-exchange timer keeps
    ''' running while the base cannot be read.
    ''' </summary>
    <Fact>
    Public Sub AnotherSchemaPickedForAnExistingScheduleIsSavedWhenTheScheduleStaysTheSame()
        Using bases As New ExchangeHost(), answers As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.NewBase("MexRelink")
            ' Seeds two export schemas, coded 1 and 2 in a fresh base, and one exchange schema.
            ' Its single schedule is linked to schema 1.
            ExchangeHost.Execute(base, "INSERT INTO [Схемы экспорта] ([Наименование схемы экспорта], [Наименование файла]) VALUES (N'Первая', N'a.csv'); " &
                "INSERT INTO [Схемы экспорта] ([Наименование схемы экспорта], [Наименование файла]) VALUES (N'Вторая', N'b.csv'); " &
                "INSERT INTO [Схемы Обмена] ([Наименование схемы]) VALUES (N'Обмен'); " &
                "INSERT INTO [Схемы Обмена Расписания] ([Код схемы обмена], [Код связанной схемы]) VALUES (1, 1)")
            ' The form reads the base from Conf.ActiveBaseName and not from the tree node. The
            ' same setting is switched further down to make the base unreachable.
            Conf.ActiveBaseName = base
            ' Другая схема выбрана, расписание проверено при уходе с него без изменений.
            answers.On(Of MarketExchangeScheduleForm)(
                Sub(d)
                    ' The dialog's combo handlers only act on a selection made while the combo has
                    ' focus, which Choose provides. ValidateChildren then checks the schedule as
                    ' leaving it would.
                    Choose(d.exchangeSchemaComboBox, "Вторая")
                    d.ValidateChildren()
                    d.okButton.PerformClick()
                End Sub)
            Using form As New MarketExchangeForm(New TreeView().Nodes.Add(base), 1, False)
                form.Show()
                form.exchangeTabControl.SelectedTab = form.exportTabPage
                form.ExportSchedulesDataGridView.Rows(0).Selected = True
                ' Пока база недоступна, время обмена не читается, а таймер идет дальше.
                Conf.ActiveBaseName = base & "_нет"
                Assert.True(ManagerHost.Wait(Function() form.LastExchangeTimeUpdateTimer.Interval = 10000, 10))
                Conf.ActiveBaseName = base
                form.editExportScheduleButton.PerformClick()
                form.changeButton.PerformClick()
            End Using
            ' The schedule's linked code must now be 2, although its timing was left unchanged.
            Assert.Equal(2, ExchangeHost.Scalar(base, "SELECT [Код связанной схемы] FROM [Схемы Обмена Расписания]"))
            answers.AssertAllAnswered()
        End Using
    End Sub

    ''' <summary>
    ''' Opens an export schema's report filter from its dialog. It checks that the stored condition
    ''' is shown again and that a partner added in the filter dialog is saved next to it.
    ''' </summary>
    <Fact>
    Public Sub ReportFilterOfAnExportSchemaIsEditedInTheFilterDialogAndSavedWithTheReport()
        Using bases As New ExchangeHost(), answers As New ModalAnswers()
            Dim base As String = bases.NewBase("MexFilter")
            ' Отчет схемы с условием «По складам» = «Основной»: диалог открывается с ним, к нему добавляется партнер.
            ExchangeHost.Execute(base, "INSERT INTO [Настраиваемые отчеты] ([Наименование отчета]) VALUES (N'Отгрузки'); " &
                "INSERT INTO [Фильтры настраиваемых отчетов] ([Код отчета], [Код аналитики], [Код], [Наименование]) VALUES (1, 6, 1, N'Основной'); " &
                "INSERT INTO [Схемы экспорта] ([Наименование схемы экспорта], [Код отчета], [Вид схемы экспорта]) VALUES (N'Отгрузки XML', 1, N'Экспорт документов в XML')")
            Conf.ActiveBaseName = base
            Dim restored, left As Boolean
            answers.On(Of Market_lib.Работа_с_фильтром)(
                Sub(d)
                    ' FindRow searches column 0 for the stored item. A result above 0 counts as
                    ' the condition being restored.
                    restored = ModalAnswers.Find(Of C1.Win.C1FlexGrid.C1FlexGrid)(d, "Дерево").FindRow("Основной", 0, 0, False, True, False) > 0
                    ModalAnswers.PickInFilter(d, "По партнерам", "ООО Лютик")
                    left = ModalAnswers.LeaveFilter(d)
                End Sub)
            ' The dialog is built from the schema read by id 1 through the service connection
            ' string, which follows the active base set above.
            Using form As New MarketExchangeExportSchemaForm(Utils.MarketExchange.MarketExportSchema.SelectById(Conf.ServiceConnectionString, 1))
                form.Show()
                form.FilterEditButton.PerformClick()
            End Using
            answers.AssertAllAnswered()
            Assert.True(restored AndAlso left)
            ' Two rows must match: the original condition, and the added partner under analytic 4
            ' with code 1 and the picked name.
            Assert.Equal(2, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Фильтры настраиваемых отчетов] WHERE [Код отчета] = 1 AND " &
                "([Код аналитики] = 6 AND [Код] = 1 OR [Код аналитики] = 4 AND [Код] = 1 AND [Наименование] = N'ООО Лютик')"))
        End Using
    End Sub

    ''' <summary>
    ''' Saves e-mail settings from their dialog with the schema and reopens them. It checks that OK
    ''' stays disabled both when the recipient is empty and when nothing has changed.
    ''' </summary>
    <Fact>
    Public Sub EmailSettingsFromTheDialogAreSavedWithTheSchemaAndShownAgain()
        Using bases As New ExchangeHost(), answers As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.NewBase("MexMail")
            ' The full-export depth of 45 is seeded so the save can be checked not to overwrite
            ' columns the e-mail dialog does not touch.
            ExchangeHost.Execute(base, "INSERT INTO [Схемы Обмена] ([Наименование схемы], [Глубина полного экспорта в днях]) VALUES (N'Почта', 45)")
            Conf.ActiveBaseName = base
            Dim parent As TreeNode = New TreeView().Nodes.Add(base)
            parent.Tag = base
            ' Starts True so that the later Assert.False proves the handler really read the button
            ' state.
            Dim okWhenEmpty As Boolean = True
            Using form As New MarketExchangeForm(parent, 1, False)
                form.Show()
                answers.On(Of EmailSettingsForm)(
                    Sub(d)
                        ' Пустой адрес получателя при заполненном отправителе: ОК недоступна (а не исключение).
                        d.emailSenderAddressTextBox.Text = "shop@galdatix.test"
                        d.ValidateChildren()
                        ' With only the sender filled, OK must be disabled after validation. The
                        ' remaining fields are then filled and validated again before OK.
                        okWhenEmpty = d.btnOk.Enabled
                        d.emailAddressTextBox.Text = "reports@galdatix.test"
                        d.emailSmtpServerTextBox.Text = "localhost"
                        d.emailSmtpPortUpDown.Value = 2525
                        d.emailLoginTextBox.Text = "shop"
                        d.emailPasswordTextBox.Text = "secret"
                        d.ValidateChildren()
                        d.btnOk.PerformClick()
                    End Sub)
                form.EmailSettingsButton.PerformClick()
                ' The recipient from the dialog must appear in the form before the form is saved.
                Assert.Equal("reports@galdatix.test", form.EmailTextBox.Text)
                form.changeButton.PerformClick()
                Assert.True(form.IsDisposed)
            End Using
            Assert.False(okWhenEmpty)
            Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы Обмена] WHERE [Email адрес для отправки отчетов] = 'reports@galdatix.test' AND " &
                "[Email адрес отправителя] = 'shop@galdatix.test' AND [Smtp сервер] = 'localhost' AND [Smtp порт] = 2525 AND [Smtp логин] = 'shop' AND [Глубина полного экспорта в днях] = 45"))
            ' The SMTP password is stored encrypted with CryptData and must decrypt to the value
            ' typed in the dialog.
            Assert.Equal("secret", New CryptData(DirectCast(ExchangeHost.Scalar(base, "SELECT [Smtp пароль] FROM [Схемы Обмена]"), Byte())).DecryptString())

            ' Диалог снова: поля из базы, без изменений ОК недоступна; пароль остается прежним.
            Dim shown As String = Nothing, okUnchanged As Boolean = True
            Using form As New MarketExchangeForm(parent, 1, False)
                form.Show()
                answers.On(Of EmailSettingsForm)(
                    Sub(d)
                        ' Concatenates server and port to compare both loaded values in one
                        ' assertion.
                        shown = d.emailSmtpServerTextBox.Text & ":" & d.emailSmtpPortUpDown.Value
                        okUnchanged = d.btnOk.Enabled
                        ' Cancel closes the dialog without changes, so the stored password stays
                        ' as saved before.
                        d.btnCancel.PerformClick()
                    End Sub)
                form.EmailSettingsButton.PerformClick()
            End Using
            Assert.Equal("localhost:2525", shown)
            Assert.False(okUnchanged)
            answers.AssertAllAnswered()
        End Using
    End Sub

    ''' <summary>
    ''' Adds an import schema from the schedule dialog through the selector and name prompt, twice
    ''' with the same name. It checks the report created for the schema keeps the date interval
    ''' chosen, and that the second attempt is refused with a message.
    ''' </summary>
    <Fact>
    Public Sub ImportSchemaAddedFromTheScheduleDialogGetsItsReportAndKeepsTheChosenDateInterval()
        Using bases As New ExchangeHost(), answers As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.NewBase("MexImport")
            ExchangeHost.Execute(base, "INSERT INTO [Схемы Обмена] ([Наименование схемы]) VALUES (N'Статусы')")
            Conf.ActiveBaseName = base
            Dim linked As String = Nothing, intervals As String() = Nothing, chosen As String = Nothing, reopened As Object = Nothing
            ' «Добавить схему импорта»: операция Veeroute в списке, имя в InputBox (так же и второй раз, с тем же именем).
            answers.On(Of SelectorForm)(Sub(s) s.okButton.PerformClick())
            ' A handler for plain Form answers the name prompt. It fills the prompt's only TextBox
            ' and presses its AcceptButton.
            answers.On(Of Form)(
                Sub(f)
                    f.Controls.OfType(Of TextBox)().Single().Text = "Статусы из Veeroute"
                    CType(f.AcceptButton, Button).PerformClick()
                End Sub)
            answers.On(Of MarketExchangeScheduleForm)(
                Sub(d)
                    ' Registered inside the schedule handler, so it only applies once the schedule
                    ' dialog is open and its schema button is about to be pressed.
                    answers.On(Of MarketExchangeImportSchemaForm)(
                        Sub(i)
                            i.AddSchemaButton.PerformClick()
                            ' The second add uses the same name. It is refused by the database
                            ' procedure, and its error text is asserted at the end.
                            i.AddSchemaButton.PerformClick()
                            intervals = i.dateIntervalComboBox.Items.Cast(Of String)().ToArray()
                            ' Picks the entry right after the current month, at index 8. The
                            ' reopened dialog must show it again.
                            chosen = intervals(8)
                            Choose(i.dateIntervalComboBox, chosen)
                            i.Button1.PerformClick()
                        End Sub)
                    d.ExchangeSchemasButton.PerformClick()
                    linked = d.exchangeSchemaComboBox.Text
                    answers.On(Of MarketExchangeImportSchemaForm)(
                        Sub(i)
                            ' On the second opening the selected interval must equal the one
                            ' chosen, showing it was stored with the report.
                            reopened = i.dateIntervalComboBox.SelectedItem
                            i.Button1.PerformClick()
                        End Sub)
                    d.ExchangeSchemasButton.PerformClick()
                    ' The schedule dialog is cancelled. The import schema and its report were
                    ' already written by the schema dialog, so the checks below still find them.
                    d.cancelChangesButton.PerformClick()
                End Sub)
            Using form As New MarketExchangeForm(New TreeView().Nodes.Add(base), 1, False)
                form.Show()
                form.exchangeTabControl.SelectedTab = form.importTabPage
                form.addImportScheduleButton.PerformClick()
            End Using
            Assert.Equal("Статусы из Veeroute", linked)
            ' Список интервалов: относительные, затем 12 месяцев от текущего.
            Assert.Equal(19, intervals.Length)
            Assert.Equal("Прошлый месяц", intervals(5))
            ' With 19 entries and index 7 being the current month, indexes 0 to 6 are the 7
            ' relative intervals. Seven plus the 12 months gives 19. The expected text is the
            ' month name followed by the year.
            Assert.Equal(String.Join(" ", {"Январь", "Февраль", "Март", "Апрель", "Май", "Июнь", "Июль", "Август", "Сентябрь", "Октябрь", "Ноябрь", "Декабрь"}(Date.Now.Month - 1), Date.Now.Year), intervals(7))
            Assert.Equal(chosen, reopened)
            ' The schema joins its report by Код_отчета, and the report must hold the chosen
            ' interval.
            Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы импорта] s JOIN [Настраиваемые отчеты] r ON r.[Код отчета] = s.[Код_отчета] " &
                "WHERE s.[Наименование схемы импорта] = N'Статусы из Veeroute' AND s.[Операция] = N'Veeroute Статусы Документов' AND r.[Интервал дат] = @i",
                New SqlParameter("@i", chosen)))
            ' Exactly one report shows that the refused second add left no report behind.
            Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Настраиваемые отчеты]"))
            ' Та же схема второй раз: процедура отказывает, ее сообщение показано.
            Assert.Contains(answers.Shown, Function(t) t.StartsWith("Ошибка создания схемы импорта:Схема импорта"))
            answers.AssertAllAnswered()
        End Using
    End Sub

    ''' <summary>
    ''' Creates an export schema in its dialog, changing type, action and report fields along the
    ''' way. It checks each intermediate write and the final row, then lets the service export with
    ''' the schema.
    ''' </summary>
    <Fact>
    Public Sub ExportSchemaAddedInTheDialogKeepsItsSettingsAndReportFieldsAndTheServiceExportsWithThem()
        Using bases As New ExchangeHost(), answers As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.NewBase("MexXml")
            ' The same path is used as the schema's template file and as the file the service
            ' writes, which is read at the end.
            Dim file As String = Path.Combine(bases.SyncFolder(base), "docs.xml")
            Dim user As String = "gtmx" & Guid.NewGuid().ToString("N").Substring(0, 8)
            ' Расход 40 дней назад (вне интервала «Текущий месяц»), отчет пересчета прайса пользователя, активная схема обмена
            ' с пользователем Маркета (местная учетная запись) и его ключом.
            ExchangeHost.Execute(base, "INSERT INTO [Документы] ([Код типа операции], [Номер документа], [Дата], [Код партнера], [Сумма]) VALUES (2, N'Р-0', DATEADD(day, -40, GETDATE()), 1, 7); " &
                "INSERT INTO [Настраиваемые отчеты] ([Наименование отчета], [Справочник], [Код пользователя]) VALUES (N'Опт +10%', N'Прайсы', 1); UPDATE [Пользователи] SET [Имя пользователя] = @u; " &
                "INSERT INTO [Схемы Обмена] ([Наименование схемы], [Активная], [Код пользователя], [Ключ пользователя], [Путь к папке синхронизации]) VALUES (N'XML', 1, 1, @key, @s)",
                New SqlParameter("@u", user), New SqlParameter("@key", CryptUtils.EncryptString("exchange").ToByteArray()), New SqlParameter("@s", bases.SyncFolder(base)))
            ' The dialogs read and write the base named by Conf.ActiveBaseName.
            Conf.ActiveBaseName = base
            ' Reads one column of the single export schema row. Calls made while the dialog is
            ' open show what the dialog has already written.
            Dim row As Func(Of String, Object) = Function(column) ExchangeHost.Scalar(base, "SELECT [" & column & "] FROM [Схемы экспорта]")
            Dim chosen As String = Nothing, excel As String = Nothing, tms As Object = Nothing, action As String = Nothing, ticked As String = Nothing, fields As String = Nothing
            ' Joins, in grid order, the names of rows whose selected-column cell is checked. It is
            ' used before and after the clicks to compare field sets.
            Dim checkedFields As Func(Of MarketExchangeExportSchemaForm, String) =
                Function(d) String.Join(",", d.FieldsDataGrid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) CBool(r.Cells(d.SelectedCol.Index).Value)).Select(Function(r) CStr(r.Cells(d.NameCol.Index).Value)))
            ' Opens the schema dialog from the schedule dialog and keeps the combo text after it
            ' closes, which must be the new schema's name.
            answers.On(Of MarketExchangeScheduleForm)(
                Sub(d)
                    d.ExchangeSchemasButton.PerformClick()
                    chosen = d.exchangeSchemaComboBox.Text
                    d.okButton.PerformClick()
                End Sub)
            answers.On(Of MarketExchangeExportSchemaForm)(
                Sub(d)
                    d.AddSchemaButton.PerformClick()
                    d.TemplateFilePathTextBox.Text = file
                    ' Raises OnLeave so the dialog takes the template path, as with the export
                    ' path in the first test.
                    GetType(Control).GetMethod("OnLeave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(d.TemplateFilePathTextBox, {EventArgs.Empty})
                    Choose(d.EncodingComboBox, "UTF-8")
                    Choose(d.DecimalSeparatorComboBox, ",")
                    Choose(d.DateFormatComboBox, "dd.MM.yyyy")
                    Choose(d.dateIntervalComboBox, "Текущий месяц")
                    ' Вид схемы: Excel здесь не выбирается (сообщение, прежний вид), TMS записывается, затем снова XML.
                    ModalAnswers.Pick(d.SchemaTypeComboBox, 0)
                    excel = d.SchemaTypeComboBox.Text
                    ModalAnswers.Pick(d.SchemaTypeComboBox, 3)
                    tms = row("Вид схемы экспорта")
                    ModalAnswers.Pick(d.SchemaTypeComboBox, 2)
                    ' Действие перед выгрузкой: пересчет по отчету прайсов, затем снова без действий.
                    Choose(d.ActionTypeComboBox, "Пересчет прайса")
                    Choose(d.ActionItemIdComboBox, "Опт +10%[" & user & "]")
                    ' Reads the action type and record code stored while the price recalculation
                    ' is set. They are expected as "1:1" before the action is cleared again.
                    action = row("Действие_Тип") & ":" & row("Действие_Код_записи")
                    Choose(d.ActionTypeComboBox, "<Нет действий>")
                    ' «Проставить поля» структуры XML в отчет, затем мышью, одно за другим: без даты, с ИНН и адресом партнера.
                    d.CheckStructureFieldsButton.PerformClick()
                    ticked = checkedFields(d)
                    ' Each simulated click toggles one check. Starting from number, date, sum and
                    ' partner name, date is cleared and INN and address are added. The grid order
                    ' then gives the expected second list.
                    For Each name As String In {"Дата", "ИНН", "Адрес"}
                        ClickCell(d.FieldsDataGrid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(d.NameCol.Index).Value) = name).Cells(d.SelectedCol.Index))
                    Next
                    fields = checkedFields(d)
                    d.Button1.PerformClick()
                End Sub)
            ' Наименование новой схемы (InputBox).
            answers.On(Of Form)(
                Sub(f)
                    f.Controls.OfType(Of TextBox)().Single().Text = "Документы XML"
                    CType(f.AcceptButton, Button).PerformClick()
                End Sub)
            Using form As New MarketExchangeForm(New TreeView().Nodes.Add(base), 1, False)
                form.Show()
                form.exchangeTabControl.SelectedTab = form.exportTabPage
                form.addExportScheduleButton.PerformClick()
                form.changeButton.PerformClick()
                Assert.True(form.IsDisposed)
            End Using
            answers.AssertAllAnswered()
            ' Без сообщений об ошибках: только отказ от Excel, вопрос «Проставить поля» и сохранение схемы обмена.
            Assert.Equal({"Расписание экспорта", "Схемы экспорта", "GaldaTix.MarketManager", "Экспорт в Excel и DBF создается только в Маркете.",
                "Проставить поля используемые в схеме в конструктор?", "Изменить Схему Обмена?"}, answers.Shown)
            Assert.Equal("Документы XML", chosen)
            Assert.Equal("Экспорт документов в XML", excel)
            Assert.Equal("Экспорт документов в TMS", tms)
            Assert.Equal("1:1", action)
            Assert.Equal("Номер документа,Дата,Сумма,Наименование партнера", ticked)
            Assert.Equal("Номер документа,Сумма,Наименование партнера,ИНН,Адрес", fields)
            ' The final row must keep every setting chosen in the dialog, with the action reset to
            ' type 0 and the interval stored on the linked report.
            Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [Схемы экспорта] с JOIN [Настраиваемые отчеты] о ON о.[Код отчета] = с.[Код отчета] " &
                "WHERE с.[Наименование схемы экспорта] = N'Документы XML' AND о.[Справочник] = N'Экспорт XML' AND о.[Интервал дат] = N'Текущий месяц' AND с.[Наименование файла] = @f " &
                "AND с.[Кодировка] = 65001 AND с.[Разделитель дроби] = ',' AND с.[Формат_даты] = 'dd.MM.yyyy' " &
                "AND с.[Вид схемы экспорта] = N'Экспорт документов в XML' AND с.[Действие_Тип] = 0", New SqlParameter("@f", file)))

            ' Выгрузка службы MarketExchange по расписанию с новой схемой: поля отчета (без даты), документы интервала, кодировка и разделитель схемы.
            Run("useradd", "-M -s /usr/sbin/nologin " & user, Nothing)
            ' Finally deletes the account even if the service steps fail.
            Try
                Run("chpasswd", "", user & ":exchange" & vbLf)
                ' The service is started only now, so it loads the active schema including the
                ' export schedule saved above.
                bases.Start("GaldaTix.MarketExchange.dll")
                Using service As MarketExchangeService = bases.Connect(Function() New MarketExchangeService())
                    Assert.True(ManagerHost.Wait(Function() service.GetExchangeSchema(base, 1) IsNot Nothing, 30))
                    ' Forces the export of the schedule linked to schema 1, found by its record
                    ' code.
                    service.GetExchangeSchema(base, 1).ForceExport(CInt(ExchangeHost.Scalar(base, "SELECT [Код записи] FROM [Схемы Обмена Расписания] WHERE [Код связанной схемы] = 1")))
                End Using
            Finally
                Run("userdel", user, Nothing)
            End Try
            ' Fully qualified because the local variable file hides System.IO.File in this method.
            Dim xml As String = System.IO.File.ReadAllText(file)
            Assert.Contains("encoding=""utf-8""", xml)
            ' The document appears with only the ticked fields, its date as written by the
            ' service, the escaped partner name, and the sum with the schema's comma separator.
            Assert.Contains("<Документ Номер=""Р-1""><Дата>[Дата]</Дата><Партнер>Магазин у дома &amp; Ко</Партнер><Сумма>125,00</Сумма></Документ>", xml)
            ' The document dated 40 days back lies outside the current-month interval and must not
            ' be exported.
            Assert.DoesNotContain("Р-0", xml)
        End Using
    End Sub

    ''' <summary>Выбор в списке с фокусом на нем, как пользователем: обработчики списков диалога пишут только выбор в фокусе.</summary>
    Private Shared Sub Choose(ByVal combo As ComboBox, ByVal item As String)
        ' If the text is not among the items, IndexOf gives -1 and the selection is cleared.
        combo.Focus()
        combo.SelectedIndex = combo.Items.Cast(Of Object)().Select(Function(i) combo.GetItemText(i)).ToList().IndexOf(item)
    End Sub

    ''' <summary>Щелчок мышью по ячейке таблицы: нажатие, отпускание и щелчок в ее середине.</summary>
    Private Shared Sub ClickCell(ByVal cell As DataGridViewCell)
        ' The click point is the centre of the cell's displayed rectangle, in grid coordinates.
        Dim grid As DataGridView = cell.DataGridView, bounds As Drawing.Rectangle = grid.GetCellDisplayRectangle(cell.ColumnIndex, cell.RowIndex, False)
        ' Down, up and click are raised in the order a real left click produces them.
        For Each method As String In {"OnMouseDown", "OnMouseUp", "OnMouseClick"}
            GetType(DataGridView).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, bounds.X + bounds.Width \ 2, bounds.Y + bounds.Height \ 2, 0)})
        Next
    End Sub

    ''' <summary>Правый щелчок по узлу дерева (меню строится, как в trvMenu_MouseDown) и пункт меню.</summary>
    Private Shared Sub ContextMenu(ByVal menu As GaldaTix.MarketManager.menu, ByVal node As TreeNode, ByVal item As String)
        ' Selects the node first, as the right mouse-down does, before the menu is built for it.
        menu.trvMenu.SelectedNode = node
        ' CreateContextMenu is private, so it is called through reflection with the node to fill
        ' ContextMenuStrip1.
        GetType(GaldaTix.MarketManager.menu).GetMethod("CreateContextMenu", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(menu, {node})
        ' Single throws if the item is absent or duplicated, so a renamed menu entry fails here.
        Dim clicked As ToolStripItem = menu.ContextMenuStrip1.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = item)
        ' Raising ItemClicked directly runs the item's handler without showing the menu.
        GetType(ToolStrip).GetMethod("OnItemClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(menu.ContextMenuStrip1, {New ToolStripItemClickedEventArgs(clicked)})
    End Sub

    ''' <summary>Левый щелчок по узлу дерева: панель справа, как в trvMenu_MouseClick.</summary>
    Private Shared Sub OpenRightForm(ByVal menu As GaldaTix.MarketManager.menu, ByVal node As TreeNode)
        menu.trvMenu.SelectedNode = node
        ' The overload is chosen by its three parameter types: the node name, the node and its
        ' parent.
        GetType(GaldaTix.MarketManager.menu).GetMethod("OpenRightForm", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(String), GetType(TreeNode), GetType(TreeNode)}, Nothing).
            Invoke(menu, {node.Name, node, node.Parent})
    End Sub

    ''' <summary>
    ''' Runs a system tool with redirected standard input and fails the test unless it exits with
    ''' code 0.
    ''' </summary>
    Private Shared Sub Run(ByVal file As String, ByVal arguments As String, ByVal input As String)
        Using p As Process = Process.Start(New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardInput = True})
            If input IsNot Nothing Then p.StandardInput.Write(input)
            ' Closing standard input signals end of input. A tool reading stdin would otherwise
            ' wait forever, and WaitForExit would never return.
            p.StandardInput.Close()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

End Class
