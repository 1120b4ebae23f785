Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports GaldaTix.Remoting.WebMagazinSync
Imports GaldaTix.Tests
Imports GaldaTix.Utils.Cryptography
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' «Веб магазины» главного окна (menu) на своей базе, со службой WebMagazinSync в хосте, MariaDB и FTP из hosts.sh:
''' магазин создается, открывается и удаляется из дерева, как мышью, его форма проверяет MySQL и FTP и запускает обмен.
''' </summary>
<Collection("IPC")>
<Trait("Category", "SqlServer")>
<Trait("Category", "Hosts")>
Public Class WebMagazinFormTests
    Implements IClassFixture(Of WebMagazinFormTests.Shops)

    ''' <summary>База Маркета, база MySQL магазина (схема 006), хост со службой и главное окно на них.</summary>
    Public NotInheritable Class Shops
        Implements IDisposable

        ''' <summary>
        ''' Field initializers run in declaration order: Base needs Bases, MySql needs Base, so
        ''' reordering these lines breaks construction.
        ''' </summary>
        Public ReadOnly Bases As New ExchangeHost()
        Public ReadOnly Base As String = Bases.NewBase("WebForm")
        Public ReadOnly MySql As New MySqlConnectionStringBuilder(HostProcess.CreateMySqlDatabase("galdatix_" & Base.ToLower()))
        ''' <summary>
        ''' Both FTP values come from the environment with defaults.
        ''' </summary>
        Public ReadOnly FtpUser As String = HostProcess.Env("GALDATIX_FTP_USER", "galdatixftp"), FtpPassword As String = HostProcess.Env("GALDATIX_FTP_PASSWORD", "")
        Public ReadOnly Service As IService = DirectCast(Activator.GetObject(GetType(IService), "ipc://" & RemotingSettings.PortName & "/" & RemotingSettings.ObjectName), IService)
        ''' <summary>
        ''' The main window is created here and shown in the constructor once the service is
        ''' connected.
        ''' </summary>
        Public ReadOnly Manager As New GaldaTix.MarketManager.menu()

        Public Sub New()
            ' Пользователь Маркета — учетная запись FTP (вход службы проверяется PAM), его склад по умолчанию — «Основной».
            ExchangeHost.Execute(Base,
                "UPDATE [Пользователи] SET [Имя пользователя] = @user, [Склад по умолчанию] = 1; " &
                "INSERT INTO [Фильтр_в_формах] ([Наименование формы], [Наименование фильтра]) VALUES (N'Веб магазин.По товару', N'Чай и кофе'); " &
                "INSERT INTO [Фильтр_в_формах] ([Наименование формы], [Наименование фильтра]) VALUES (N'Веб магазин.По партнеру', N'Тверь'); " &
                "INSERT INTO [wm_Таблицы_экспорта_Веб_магазина] ([Наименование таблицы в MySql], [Хранимая процедура]) VALUES ('товары', 'wm_Товары')",
                New SqlParameter("@user", FtpUser))
            Using cnn As New MySqlConnection(MySql.ConnectionString)
                cnn.Open()
                ' Walks up from the test assembly folder to the one holding GaldaTix.sln; with no
                ' such ancestor GetDirectoryName returns Nothing and Path.Combine throws.
                Dim repository As String = Path.GetDirectoryName(GetType(Shops).Assembly.Location)
                Do Until File.Exists(Path.Combine(repository, "GaldaTix.sln"))
                    repository = Path.GetDirectoryName(repository)
                Loop
                ' The whole schema script is sent as one MySQL command.
                Call New MySqlCommand(File.ReadAllText(Path.Combine(repository, "006_GaldaTixWebMagazinSync", "src", "MySql", "WebMagazin.sql")), cnn).ExecuteNonQuery()
            End Using
            Bases.Start("GaldaTix.WebMagazinSync.dll")
            ' The service is started only after the MySQL schema exists; If keeps the lambda from
            ' returning Nothing when shop 0 is unknown.
            Bases.Connect(Function() If(Service.GetWebMagazin(Base, 0), New Object()))
            ' Окно загружается скрытым (значок в трее) и показывается снова, как второй запуск.
            Manager.Show()
            Manager.Show()
        End Sub

        ''' <summary>Узел «Веб магазины» базы.</summary>
        Public Function Container() As TreeNode
            ' The base node is matched by Tag, and its shop container by a Name starting with
            ' "WebMagazins".
            Dim baseNode = Manager.trvMenu.Nodes("Server").Nodes("Bases").Nodes.Cast(Of TreeNode)().Single(Function(n) CStr(n.Tag) = Base)
            Return baseNode.Nodes.Cast(Of TreeNode)().Single(Function(n) n.Name.StartsWith("WebMagazins"))
        End Function

        ''' <summary>Узел магазина по коду.</summary>
        Public Function ShopNode(ByVal cod As Integer) As TreeNode
            ' SingleOrDefault returns Nothing once the shop is deleted; the type test skips nodes
            ' whose Tag is not an Integer.
            Return Container().Nodes.Cast(Of TreeNode)().SingleOrDefault(Function(n) TypeOf n.Tag Is Integer AndAlso CInt(n.Tag) = cod)
        End Function

        ''' <summary>Щелчок мышью по узлу дерева: левой кнопкой открывает панель, правой строит контекстное меню.</summary>
        Public Sub Click(ByVal node As TreeNode, ByVal button As MouseButtons)
            ' EnsureVisible scrolls the node into view so its Bounds give a point on screen.
            node.EnsureVisible()
            ' Two pixels in from the left and halfway down, e.g. Top 40 and Height 17 give y = 40
            ' + 17 \ 2 = 48.
            Dim center = New Drawing.Point(node.Bounds.Left + 2, node.Bounds.Top + node.Bounds.Height \ 2)
            Dim args As New MouseEventArgs(button, 1, center.X, center.Y, 0)
            ' A right click raises only MouseDown, which builds the context menu; a left click
            ' raises down, up and click like the mouse does.
            For Each handler As String In If(button = MouseButtons.Right, {"OnMouseDown"}, {"OnMouseDown", "OnMouseUp", "OnMouseClick"})
                ' These handlers are protected on Control, so they are invoked by reflection on
                ' the tree.
                GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Manager.trvMenu, {args})
            Next
        End Sub

        ''' <summary>Пункт контекстного меню узла.</summary>
        Public Sub ContextMenu(ByVal node As TreeNode, ByVal item As String)
            ' The right click comes first so the menu is built for this node.
            Click(node, MouseButtons.Right)
            ' Щелчок по пункту (PerformClick в Mono не поднимает ItemClicked меню).
            GetType(ToolStrip).GetMethod("OnItemClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Manager.ContextMenuStrip1,
                {New ToolStripItemClickedEventArgs(Manager.ContextMenuStrip1.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = item))})
        End Sub

        ''' <summary>Открытая панель магазина.</summary>
        Public Function Panel() As WebMagazinForm
            ' The first open shop panel; SingleOrDefault throws if two undisposed panels are owned
            ' by the window.
            Return Manager.OwnedForms.OfType(Of WebMagazinForm)().SingleOrDefault(Function(f) Not f.IsDisposed)
        End Function

        ''' <summary>Панель магазина, открытая щелчком по его узлу.</summary>
        Public Function Open(ByVal cod As Integer) As WebMagazinForm
            Click(ShopNode(cod), MouseButtons.Left)
            Return Panel()
        End Function

        ''' <summary>Новый магазин из меню «Добавить Веб магазин...» с MySQL и FTP этой машины; его код.</summary>
        Public Function Create(ByVal name As String) As Integer
            ContextMenu(Container(), "Добавить Веб магазин...")
            Dim form = Panel()
            Fill(form, name)
            Save(form)
            ' The code is looked up by name, so each test uses its own shop name; CInt throws if
            ' nothing was saved.
            Return CInt(ExchangeHost.Scalar(Base, "SELECT [Код веб магазина] FROM [Веб магазины] WHERE [Наименование веб магазина] = @name", New SqlParameter("@name", name)))
        End Function

        ''' <summary>«Создать» или «Изменить» с ответом «Да»; форма закрывается.</summary>
        Public Shared Sub Save(ByVal form As WebMagazinForm)
            ' Mono проверяет при закрытии формы все поля: пароль почты (пустой) подтверждается.
            Using answers As New ModalAnswers(ModalAnswers.Yes) With {.Password = ""}
                ' Кнопка получает фокус, как от мыши: поле, которое его теряет, проверяется до сохранения.
                form.ActiveControl = form.createOrChangeButton
                form.createOrChangeButton.PerformClick()
                answers.AssertAllAnswered()
            End Using
            ' A successful save must dispose the form.
            Assert.True(form.IsDisposed)
        End Sub

        ''' <summary>
        ''' Fills every field with this machine's MySQL, FTP and SMTP settings; showing passwords
        ''' comes first.
        ''' </summary>
        Public Sub Fill(ByVal form As WebMagazinForm, ByVal name As String)
            form.showPasswordCheckBox.Checked = True
            form.webMagazinNameTextBox.Text = name
            form.mySqlUrlTextBox.Text = "localhost"
            form.mySqlPortNumericUpDown.Value = MySql.Port
            form.mySqlDbNameTextBox.Text = MySql.Database
            form.mySqlLoginTextBox.Text = MySql.UserID
            form.mySqlPasswordTextBox.Text = MySql.Password
            form.ftpUrlTextBox.Text = "ftp://localhost"
            ' FTP_PORT defaults to 21.
            form.ftpPortNumericUpDown.Value = CInt(HostProcess.Env("FTP_PORT", "21"))
            form.ftpLoginTextBox.Text = FtpUser
            form.ftpPasswordTextBox.Text = FtpPassword
            form.ftpDirectoryTextBox.Text = "/"
            form.smtpServerTextBox.Text = "localhost"
            form.emailFromTextBox.Text = "shop@" & Base.ToLower() & ".test"
        End Sub

        ''' <summary>
        ''' Пользователь Маркета и его ключ записаны в базу (выбор в форме — MarketExchangeFormTests); active —
        ''' магазин включен и служба о нем знает.
        ''' </summary>
        Public Sub GiveUser(ByVal cod As Integer, ByVal active As Boolean)
            ' Writes the user and the key encrypted from the FTP password straight into the base,
            ' bypassing the form.
            ExchangeHost.Execute(Base, "UPDATE [Веб магазины] SET [Активный] = @active, [Код пользователя] = 1, [Ключ пользователя] = @key WHERE [Код веб магазина] = @cod",
                New SqlParameter("@key", CryptUtils.EncryptString(FtpPassword).ToByteArray()), New SqlParameter("@cod", cod), New SqlParameter("@active", active))
            ' Only an active shop is announced to the service; with False the service is not told
            ' of it.
            If active Then Service.SettingsChange(Base, cod)
        End Sub

        Public Function MySqlScalar(ByVal sql As String) As Object
            ' Each query opens its own connection, closed by Using.
            Using cnn As New MySqlConnection(MySql.ConnectionString)
                cnn.Open()
                Return New MySqlCommand(sql, cnn).ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The window is disposed before the host, and the MySQL database last.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Manager.Dispose()
            Bases.Dispose()
            HostProcess.DropMySqlDatabase(MySql.ConnectionString)
        End Sub
    End Class

    Private ReadOnly host As Shops

    ''' <summary>
    ''' xUnit injects the shared Shops fixture, so every test here uses one window, base and
    ''' service.
    ''' </summary>
    Public Sub New(ByVal host As Shops)
        Me.host = host
    End Sub

    <Fact>
    Public Sub ShopCreatedFromTheMenuIsSavedAndAddedToTheTree()
        Dim cod As Integer = host.Create("Создан")
        ' A shop made from the menu is saved inactive with the MySQL, FTP and SMTP values that
        ' Fill typed.
        Assert.Equal(1, ExchangeHost.Scalar(host.Base, "SELECT COUNT(*) FROM [Веб магазины] WHERE [Код веб магазина] = @cod AND [Активный] = 0 AND " &
            "[MySqlUrl] = 'localhost' AND [MySqlDbName] = @db AND [FtpUrl] = 'ftp://localhost' AND [FtpLogin] = @ftp AND [Smtp сервер] = 'localhost'",
            New SqlParameter("@cod", cod), New SqlParameter("@db", host.MySql.Database), New SqlParameter("@ftp", host.FtpUser)))
        Assert.Equal("Создан", host.ShopNode(cod).Text)
    End Sub

    <Fact>
    Public Sub ShopEditedFromTheTreeIsSwitchedOnWithItsFiltersAndTakenByTheService()
        Dim cod As Integer = host.Create("Изменяемый")
        ' The shop gets a user and key but stays inactive until the form turns exchange on.
        host.GiveUser(cod, False)
        Dim form = host.Open(cod)
        ' Первый пользователь списка (индекс 0) показывает свой склад по умолчанию.
        Assert.Equal(0, form.marketUserComboBox.SelectedIndex)
        Assert.Equal("Основной", form.storeUserForGuestOrderLabel.Text)
        form.webMagazinNameTextBox.Text = "Изменен"
        form.exchangeOnCheckBox.Checked = True
        ' FindStringExact returns the index of the filter name, which Pick then chooses.
        ModalAnswers.Pick(form.filterTovarComboBox, form.filterTovarComboBox.FindStringExact("Чай и кофе"))
        ModalAnswers.Pick(form.filterClientComboBox, form.filterClientComboBox.FindStringExact("Тверь"))
        ' Адрес сайта проверяется, когда поле теряет фокус: https остается, последняя косая черта снимается.
        form.ActiveControl = form.siteUrlTextBox
        form.siteUrlTextBox.Text = "https://shop.test/"
        Shops.Save(form)
        ' Both filters must be stored by their codes in Фильтр_в_формах, with the new name and the
        ' trimmed site address.
        Assert.Equal(1, ExchangeHost.Scalar(host.Base, "SELECT COUNT(*) FROM [Веб магазины] w " &
            "JOIN [Фильтр_в_формах] t ON t.[Код фильтра в форме] = w.[Код фильтра по товару] AND t.[Наименование фильтра] = N'Чай и кофе' " &
            "JOIN [Фильтр_в_формах] p ON p.[Код фильтра в форме] = w.[Код фильтра по партнерам] AND p.[Наименование фильтра] = N'Тверь' " &
            "WHERE w.[Код веб магазина] = @cod AND w.[Активный] = 1 AND w.[Наименование веб магазина] = N'Изменен' AND w.[Адрес сайта] = 'https://shop.test'", New SqlParameter("@cod", cod)))
        Assert.Equal("Изменен", host.ShopNode(cod).Text)
        ' Saving with exchange on must make the service know the shop.
        Assert.NotNull(host.Service.GetWebMagazin(host.Base, cod))
    End Sub

    <Fact>
    Public Sub GoodsFilterMadeInTheFilterDialogIsSavedByNameWithTheShop()
        Dim cod As Integer = host.Create("С фильтром")
        Dim form = host.Open(cod)
        ' Set inside the filter dialog callback and checked after it returns.
        Dim left As Boolean
        Using answers As New ModalAnswers() With {.YesToMessages = True}
            ' «Записать» при «по умолчанию» спрашивает имя нового фильтра (Новая_запись).
            answers.On(Of Market_lib.Новая_запись)(
                Sub(d)
                    ModalAnswers.Find(Of TextBox)(d, "Наименование").Text = "Только кофе"
                    ModalAnswers.Find(Of Button)(d, "Запись_фильтра").PerformClick()
                End Sub)
            answers.On(Of Market_lib.Работа_с_фильтром)(
                Sub(d)
                    ModalAnswers.PickInFilter(d, "По товарам", "Кофе")
                    ModalAnswers.Find(Of Button)(d, "Запись_фильтра").PerformClick()
                    left = ModalAnswers.LeaveFilter(d)
                End Sub)
            form.webMagazinTabControl.SelectedTab = form.exportTabPage
            form.changeFilterTovarButton.PerformClick()
        End Using
        Assert.True(left)
        ' The new filter's name must appear in the goods filter list of the shop form.
        Assert.Equal("Только кофе", form.filterTovarComboBox.Text)
        Shops.Save(form)
        ' The filter must be stored under its name with one value, "Кофе", under analytics code 1.
        Assert.Equal(1, ExchangeHost.Scalar(host.Base, "SELECT COUNT(*) FROM [Веб магазины] w " &
            "JOIN [Фильтр_в_формах] f ON f.[Код фильтра в форме] = w.[Код фильтра по товару] AND f.[Наименование фильтра] = N'Только кофе' " &
            "JOIN [Фильтр_в_формах_значения] v ON v.[Код фильтра в форме] = f.[Код фильтра в форме] AND v.[Код аналитики] = 1 AND v.[Наименование] = N'Кофе' " &
            "WHERE w.[Код веб магазина] = @cod", New SqlParameter("@cod", cod)))
    End Sub

    <Fact>
    Public Sub ShopWithoutTheUsersPasswordIsNotSwitchedOn()
        Dim cod As Integer = host.Create("Без пароля")
        ' The user code is set without a key, so no password is stored for the user.
        ExchangeHost.Execute(host.Base, "UPDATE [Веб магазины] SET [Код пользователя] = 1 WHERE [Код веб магазина] = @cod", New SqlParameter("@cod", cod))
        Dim form = host.Open(cod)
        form.exchangeOnCheckBox.Checked = True
        Using answers As New ModalAnswers() With {.Password = "", .YesToMessages = True}
            form.createOrChangeButton.PerformClick()
            ' The first message shown must report the missing password.
            Assert.StartsWith("Не введен пароль для 'Пользователь Маркет'", answers.Shown.First())
            ' The save was refused, so the form is closed by hand.
            form.Close()
        End Using
        ' The refused shop must stay inactive.
        Assert.Equal(0, ExchangeHost.Scalar(host.Base, "SELECT COUNT(*) FROM [Веб магазины] WHERE [Код веб магазина] = @cod AND [Активный] = 1", New SqlParameter("@cod", cod)))
    End Sub

    <Fact>
    Public Sub ShopDeletedFromTheTreeLeavesTheDatabaseAndTheService()
        Dim cod As Integer = host.Create("Удаляемый")
        ' Made active so the service knows the shop before the delete.
        host.GiveUser(cod, True)
        Assert.NotNull(host.Service.GetWebMagazin(host.Base, cod))
        Using answers As New ModalAnswers(ModalAnswers.Yes)
            host.ContextMenu(host.ShopNode(cod), "Удалить")
            answers.AssertAllAnswered()
        End Using
        ' Deleting removes the row, the tree node and the service's shop.
        Assert.Equal(0, ExchangeHost.Scalar(host.Base, "SELECT COUNT(*) FROM [Веб магазины] WHERE [Код веб магазина] = @cod", New SqlParameter("@cod", cod)))
        Assert.Null(host.ShopNode(cod))
        Assert.Null(host.Service.GetWebMagazin(host.Base, cod))
    End Sub

    <Fact>
    Public Sub MySqlAndFtpOfANewShopAreCheckedOnTheServers()
        ' A file is written to the FTP directory so the FTP check can list it.
        File.WriteAllText(Path.Combine(HostProcess.Env("GALDATIX_FTP_DIR", ""), "check.txt"), "FTP")
        host.ContextMenu(host.Container(), "Добавить Веб магазин...")
        Dim form = host.Panel()
        host.Fill(form, "Проверяемый")
        Using answers As New ModalAnswers() With {.Password = "", .YesToMessages = True}
            form.ValidateChildren()
            form.checkMySqlButton.PerformClick()
            ' The MySQL check must leave exactly one log entry.
            Assert.Contains("Соединение с MySql успешно установлено.", answers.Logs.Single())
            form.checkFtpButton.PerformClick()
            ' The FTP log must list check.txt; the log text is the failure message.
            Assert.True(answers.Logs.Last().Contains("check.txt"), answers.Logs.Last())
            Assert.Contains("Соединение успешно установлено.", answers.Logs.Last())
            form.cancelCreateOrChangeButton.PerformClick()
        End Using
        ' Cancel disposes the form and saves nothing.
        Assert.True(form.IsDisposed)
        Assert.Equal(0, ExchangeHost.Scalar(host.Base, "SELECT COUNT(*) FROM [Веб магазины] WHERE [Наименование веб магазина] = N'Проверяемый'"))
    End Sub

    <Fact>
    Public Sub ExportAndImportRunFromTheFormAndOrderStatusesAreMapped()
        Dim cod As Integer = host.Create("Обмен")
        host.GiveUser(cod, True)
        Dim form = host.Open(cod)
        Dim shown As String = Nothing
        Using answers As New ModalAnswers() With {.Password = "", .YesToMessages = True}
            ' Статус заказа сайта «Получен» (пока «<нет>») соответствует статусу документа Маркета «Отгружен»: ячейка выбирается
            ' в правке таблицы, как мышью, и ее список берет строку.
            answers.On(Of WebMagazinStatusForm)(
                Sub(f)
                    ' The cell in the second column of the "Получен" row is made current, as a
                    ' mouse click would.
                    f.statusGrid.CurrentCell = f.statusGrid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = "Получен").Cells(1)
                    ' Read before editing, so the value held before the change is kept.
                    shown = CStr(f.statusGrid.CurrentCell.FormattedValue)
                    ' BeginEdit(True) opens the cell's editor, whose EditingControl is a ComboBox.
                    f.statusGrid.BeginEdit(True)
                    Dim combo = DirectCast(f.statusGrid.EditingControl, ComboBox)
                    combo.SelectedIndex = combo.FindStringExact("Отгружен")
                    f.okButton.PerformClick()
                End Sub)
            form.webMagazinTabControl.SelectedTab = form.exportTabPage
            form.exportNowButton.PerformClick()
            form.webMagazinTabControl.SelectedTab = form.importTabPage
            form.importNowButton.PerformClick()
            ' Export and import each show one message, and nothing else is shown before them.
            Assert.Equal({"Экспорт выполнен.", "Импорт выполнен."}, answers.Shown)
            form.webMagazinTabControl.SelectedTab = form.exportTabPage
            form.exportStatusButton.PerformClick()
            form.Close()
        End Using
        ' Goods exported to MySQL are joined in order of their code.
        Assert.Equal("Чай;Кофе", host.MySqlScalar("SELECT GROUP_CONCAT(`Наименование` ORDER BY `Код_товара` SEPARATOR ';') FROM `товары`"))
        Assert.Equal("<нет>", shown)
        ' The site status "Получен" must hold the Market status code of "Отгружен" for operation
        ' type 2.
        Assert.Equal(ExchangeHost.Scalar(host.Base, "SELECT [Код статуса] FROM [Статусы документов] WHERE [Код типа операции] = 2 AND [Наименование] = N'Отгружен'"),
            host.MySqlScalar("SELECT `Код_статуса_маркета` FROM `статусы` WHERE `Наименование_статуса` = 'Получен'"))
    End Sub

End Class
