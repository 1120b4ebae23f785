Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports GaldaTix.Remoting.PdaExchange
Imports GaldaTix.Tests
Imports GaldaTix.Utils.Cryptography
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' «Обмен с КПК» (PdaExchangeForm) на своей базе, как его открывает главное окно, со службой PdaExchange в хосте
''' и MariaDB из hosts.sh.
''' </summary>
<Collection("IPC")>
<Trait("Category", "SqlServer")>
<Trait("Category", "Hosts")>
Public Class PdaExchangeFormTests

    <Fact>
    Public Sub SettingsSavedMySqlCheckedTablesCreatedAndExchangeRunFromTheForm()
        ' ExchangeHost supplies a fresh base; YesToMessages answers message boxes with Yes while
        ' they are recorded for the checks below.
        Using bases As New ExchangeHost(), dialogs As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.NewBase("PdaForm")
            ' The MySQL database is named from the lowercased base and is dropped in Finally.
            Dim mySql As String = HostProcess.CreateMySqlDatabase("galdatix_" & base.ToLower())
            Try
                ' Пользователь Маркета и его ключ уже записаны (выбор в форме — MarketExchangeFormTests).
                ExchangeHost.Execute(base,
                    "INSERT INTO [mb_Таблицы_экспорта] ([Наименование таблицы], [Хранимая процедура], [Тип таблицы]) VALUES ('Товары', 'mb_Экспорт_товаров', 'Основная'); " &
                    "INSERT INTO [mb_Таблицы_экспорта] ([Наименование таблицы], [Хранимая процедура], [Тип таблицы]) VALUES ('Остатки', 'mb_Экспорт_остатков', 'Остатки'); " &
                    "UPDATE [Товары] SET [Остаток] = 4; " &
                    "INSERT INTO [mb_Обмен_с_КПК] ([Код пользователя], [Ключ пользователя]) VALUES (1, @key)",
                    New SqlParameter("@key", CryptUtils.EncryptString("exchange").ToByteArray()))
                ' The service starts only after the seeding, so the key and export tables are in
                ' the base when it loads.
                bases.Start("GaldaTix.PdaExchange.dll")
                ' A remoting proxy to the service over IPC, built from the port and object names
                ' in RemotingSettings.
                Dim service As IService = DirectCast(Activator.GetObject(GetType(IService), "ipc://" & RemotingSettings.PortName & "/" & RemotingSettings.ObjectName), IService)
                ' If replaces a missing job with a new Object, so the lambda never returns
                ' Nothing, even before the base has a job.
                bases.Connect(Function() If(service.GetDatabaseJob(base), New Object()))

                ' The connection string is parsed so port, database, user and password can be
                ' typed into the form.
                Dim my As New MySqlConnectionStringBuilder(mySql)
                ' The form opens on the base named in Conf.ActiveBaseName.
                Conf.ActiveBaseName = base
                Using form As New PdaExchangeForm()
                    form.Show()
                    ModalAnswers.Find(Of TextBox)(form, "mySqlUrlTextBox").Text = "localhost"
                    ModalAnswers.Find(Of NumericUpDown)(form, "mySqlPortNumericUpDown").Value = my.Port
                    ModalAnswers.Find(Of TextBox)(form, "mySqlBaseNameTextBox").Text = my.Database
                    ModalAnswers.Find(Of TextBox)(form, "mySqlUserNameTextBox").Text = my.UserID
                    ModalAnswers.Find(Of TextBox)(form, "mySqlUserPasswordTextBox").Text = my.Password
                    ' Any password prompt raised during the checks is answered with the same MySQL
                    ' password.
                    dialogs.Password = my.Password
                    ModalAnswers.Find(Of CheckBox)(form, "exchangeActiveCheckBox").Checked = True
                    ' ValidateChildren commits the typed values before the buttons read them.
                    form.ValidateChildren()

                    ModalAnswers.Find(Of Button)(form, "checkMySqlConnectionButton").PerformClick()
                    ' The connection check must leave exactly one log entry.
                    Assert.Contains("Соединение с MySql успешно установлено.", dialogs.Logs.Single())
                    ModalAnswers.Find(Of Button)(form, "createMySqlTablesButton").PerformClick()
                    Assert.Contains("Все таблицы успешно созданы на сервере MySql.", dialogs.Logs.Last())
                    ModalAnswers.Find(Of Button)(form, "changeButton").PerformClick()
                    ' Saving closes and disposes the form.
                    Assert.True(form.IsDisposed)
                End Using
                ' The saved row must be active and hold the main MySQL address and database name.
                Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [mb_Обмен_с_КПК] WHERE [Активный] = 1 AND [Адрес MySql основной] = 'localhost' AND [Имя базы MySql основной] = @db",
                    New SqlParameter("@db", my.Database)))
                ' Служба узнала о настройках: у нее есть задание базы.
                Assert.NotNull(service.GetDatabaseJob(base))

                ' A new form instance reads back the saved settings before the manual exchange
                ' runs.
                Using form As New PdaExchangeForm()
                    form.Show()
                    Dim tabs As TabControl = ModalAnswers.Find(Of TabControl)(form, "pdaExchangeTabControl")
                    tabs.SelectedIndex = 1
                    ModalAnswers.Find(Of ComboBox)(form, "exportNowTypeComboBox").SelectedIndex = 1
                    ModalAnswers.Find(Of Button)(form, "exportNowButton").PerformClick()
                    tabs.SelectedIndex = 2
                    ModalAnswers.Find(Of Button)(form, "importNowButton").PerformClick()
                    ' Only the last two shown messages are checked, since the earlier steps shown
                    ' messages too.
                    Assert.Equal({"Экспорт выполнен.", "Импорт выполнен."}, dialogs.Shown.Skip(dialogs.Shown.Count - 2))
                    Dim lastRest As Label = ModalAnswers.Find(Of Label)(form, "lastRestExportTimeLabel")
                    ' The last rest export time is filled later, so it is polled with a limit of
                    ' 15.
                    Assert.True(ManagerHost.Wait(Function() lastRest.Text <> "", 15))
                    Assert.NotEqual("", ModalAnswers.Find(Of Label)(form, "lastImportTimeLabel").Text)
                End Using
                Using cnn As New MySqlConnection(mySql)
                    cnn.Open()
                    ' Every product's rest was set to 4, so a sum of 8 means two rest rows reached
                    ' MySQL.
                    Assert.Equal(8D, CDec(New MySqlCommand("SELECT SUM(`Остаток`) FROM `остатки`", cnn).ExecuteScalar()))
                End Using
            Finally
                ' Drops the MySQL database even if the exchange failed.
                HostProcess.DropMySqlDatabase(mySql)
            End Try
        End Using
    End Sub

End Class
