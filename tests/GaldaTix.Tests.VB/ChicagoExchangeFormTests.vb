Imports System.IO
Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports GaldaTix.Remoting.ChicagoExchange.Client
Imports GaldaTix.Tests
Imports Xunit

''' <summary>
''' «Обмен с "ST-Чикаго"» (ChicagoExchangeForm) на базе ChicagoExchangeTests (настройки, папка, файл заказов), со службой
''' ChicagoExchange в хосте: настройки сохраняются из формы, экспорт остатков и импорт заказов запускаются ее кнопками.
''' </summary>
<Collection("IPC")>
<Trait("Category", "SqlServer")>
Public Class ChicagoExchangeFormTests

    <Fact>
    Public Sub SettingsSavedAndExchangeRunFromTheForm()
        Using bases As New ChicagoExchangeTests.Bases(), dialogs As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.Import
            ExchangeHost.Execute(base, "INSERT INTO [Фильтр_в_формах] ([Наименование формы], [Наименование фильтра]) VALUES (N'Экспорт в ST-Чикаго', N'Только чай'); " &
                "UPDATE [chicagoНастройки] SET [Код прайса] = 0")
            bases.Connect(Function() New ChicagoExchangeService()).Dispose()
            Conf.ActiveBaseName = base
            Using form As New ChicagoExchangeForm()
                form.Show()
                ModalAnswers.Pick(form.filterComboBox, 1)
                form.depthOfFullExportNumericUpDown.Value = 10
                ' Код прайса набран в его поле (одна цифра поверх загруженного 0), поле покинуто.
                form.priceListNumericUpDown.Controls.OfType(Of TextBox)().Single().Text = "1"
                form.ValidateChildren()
                form.changeButton.PerformClick()
                Assert.True(form.IsDisposed)
            End Using
            Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [chicagoНастройки] c JOIN [Фильтр_в_формах] f ON f.[Код фильтра в форме] = c.[Фильтр] " &
                "WHERE f.[Наименование фильтра] = N'Только чай' AND c.[Глубина полного экспорта в днях] = 10 AND c.[Код прайса] = 1"))

            Using form As New ChicagoExchangeForm()
                form.Show()
                form.exportNowTypeComboBox.SelectedIndex = 1
                form.exportNowButton.PerformClick()
                form.importNowButton.PerformClick()
                Assert.Equal({"Экспорт выполнен.", "Импорт выполнен."}, dialogs.Shown.Skip(dialogs.Shown.Count - 2))
                Dim lastImport As Label = form.lastImportTimeLabel
                Assert.True(ManagerHost.Wait(Function() lastImport.Text <> "", 15))
            End Using
            Assert.True(File.Exists(Path.Combine(bases.SyncFolder(base), "rests.xml")))
            Assert.Equal(3D, CDec(ExchangeHost.Scalar(base, "SELECT t.[Количество] FROM [Товарооборот] t JOIN [Документы] d ON d.[Код документа] = t.[Код документа] " &
                "WHERE d.[Код импортного документа] = 'CH-1'")))
        End Using
    End Sub

    <Fact>
    Public Sub DisposedFormNoLongerReadsTheActiveBase()
        ' Форма, освобожденная без закрытия (Dispose), не оставляет своего таймера: он читал бы базу, выбранную
        ' потом в дереве, и держал бы в ней соединение из пула (отключение базы находило его).
        Dim base As String = "Чикаго_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ManagerHost.Sql("master", "CREATE DATABASE [" & base & "]")
        Try
            Conf.ActiveBaseName = "Market"
            Using form As New ChicagoExchangeForm()
                form.Show()
            End Using
            Conf.ActiveBaseName = base
            ManagerHost.Wait(Function() False, 12)
            Assert.Equal(0, ManagerHost.Sql("master", "SELECT COUNT(*) FROM master.dbo.sysprocesses WHERE dbid = DB_ID(@base)", New SqlClient.SqlParameter("@base", base)))
        Finally
            ManagerHost.DropBase(base)
        End Try
    End Sub

End Class
