Imports System.IO
Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports GaldaTix.Remoting.LordaDor.Client
Imports GaldaTix.Tests
Imports Xunit

''' <summary>
''' «Обмен с "ВЕДК"» (LordaDorForm) на базе LordaDorTests (настройки, папка, почта, заглушка EEDC), со службой LordaDor
''' в хосте: настройки сохраняются из формы, экспорт остатков и импорт заказов запускаются ее кнопками.
''' </summary>
<Collection("IPC")>
<Trait("Category", "SqlServer")>
<Trait("Category", "Hosts")>
Public Class LordaDorFormTests

    ''' <summary>
    ''' Saves the settings from the form, then reopens it to run an export and an import, and checks
    ''' the base and the sync folder after each stage.
    ''' </summary>
    <Fact>
    Public Sub SettingsSavedWithTheChosenFilterAndExchangeRunFromTheForm()
        Using bases As New LordaDorTests.Bases(), dialogs As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.Rests
            ' The filter is stored under the form name this form lists its filters by. The final
            ' query recognises it by its name, so picking index 1 below must select this row.
            ExchangeHost.Execute(base, "INSERT INTO [Фильтр_в_формах] ([Наименование формы], [Наименование фильтра]) VALUES (N'Экспорт в ВЕДК', N'Только чай')")
            bases.Connect(Function() New LordaDorService()).Dispose()

            ' Set before the form is constructed, because the form works on Conf.ActiveBaseName.
            Conf.ActiveBaseName = base
            Using form As New LordaDorForm()
                form.Show()
                ' Checks that the settings of the test base were loaded and shown as soon as the
                ' form appeared.
                Assert.Equal("Sender ID : S-1", ModalAnswers.Find(Of Label)(form, "SenderIdLabel").Text)

                ModalAnswers.Pick(ModalAnswers.Find(Of ComboBox)(form, "filterComboBox"), 1)
                ModalAnswers.Find(Of NumericUpDown)(form, "depthOfFullExportNumericUpDown").Value = 10
                ' Saving closes and disposes the form, so the IsDisposed check proves the save
                ' went through.
                ModalAnswers.Find(Of Button)(form, "changeButton").PerformClick()
                Assert.True(form.IsDisposed)
            End Using
            ' The contract code 3 was not touched by the form. A count of 1 proves the saved row
            ' holds the chosen filter and depth 10 and still keeps the contract code it had.
            Assert.Equal(1, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [vedkНастройки] v JOIN [Фильтр_в_формах] f ON f.[Код фильтра в форме] = v.[Фильтр] " &
                "WHERE f.[Наименование фильтра] = N'Только чай' AND v.[Глубина полного экспорта в днях] = 10 AND v.[Код договора] = 3"))

            Using form As New LordaDorForm()
                form.Show()
                Dim tabs As TabControl = ModalAnswers.Find(Of TabControl)(form, "lordaDorTabControl")
                ' PerformClick clicks only a button that can be selected. A button on a tab page
                ' that is not shown cannot be selected, so each page is brought up before its
                ' button is clicked.
                tabs.SelectedIndex = 1
                ModalAnswers.Find(Of ComboBox)(form, "exportNowTypeComboBox").SelectedIndex = 1
                ModalAnswers.Find(Of Button)(form, "exportNowButton").PerformClick()
                tabs.SelectedIndex = 2
                ModalAnswers.Find(Of Button)(form, "importNowButton").PerformClick()
                ' Only the last two recorded messages are compared, so messages from the settings
                ' stage do not matter here.
                Assert.Equal({"Экспорт выполнен.", "Импорт выполнен."}, dialogs.Shown.Skip(dialogs.Shown.Count - 2))
                Dim lastImport As Label = ModalAnswers.Find(Of Label)(form, "lastImportTimeLabel")
                ' The import finishes in the service, and the label is filled after it. The test
                ' polls until the label has text or the wait of 15 runs out.
                Assert.True(ManagerHost.Wait(Function() lastImport.Text <> "", 15))
            End Using
            ' stock.xml in the sync folder shows the export ran, and the document with import code
            ' 101 with quantity 3 shows the order was imported.
            Assert.True(File.Exists(Path.Combine(bases.SyncFolder(base), "stock.xml")))
            Assert.Equal(3D, CDec(ExchangeHost.Scalar(base, "SELECT t.[Количество] FROM [Товарооборот] t JOIN [Документы] d ON d.[Код документа] = t.[Код документа] " &
                "WHERE d.[Код импортного документа] = '101'")))
        End Using
    End Sub

    <Fact>
    Public Sub SavedFilterPickedInTheFilterDialogIsRewrittenAndKeptInTheSettings()
        Using bases As New LordaDorTests.Bases(), answers As New ModalAnswers() With {.YesToMessages = True}
            Dim base As String = bases.Rests
            ' The value row is tied to filter code 1, the same code the final query looks for in
            ' the settings.
            ExchangeHost.Execute(base, "INSERT INTO [Фильтр_в_формах] ([Наименование формы], [Наименование фильтра]) VALUES (N'Экспорт в ВЕДК', N'Напитки'); " &
                "INSERT INTO [Фильтр_в_формах_значения] ([Код фильтра в форме], [Код аналитики], [Код], [Наименование]) VALUES (1, 1, 1, N'Чай')")
            Conf.ActiveBaseName = base
            ' Set inside the dialog handler and asserted only after the form is gone.
            Dim restored, left As Boolean
            ' Выбранный в диалоге фильтр «Напитки» (чай) дополняется кофе и переписывается («Да»), хотя в поле
            ' его имени ничего не выделено (курсор за именем).
            answers.On(Of Market_lib.Работа_с_фильтром)(
                Sub(d)
                    Dim saved As ComboBox = ModalAnswers.Find(Of ComboBox)(d, "Сохраненные_фильтры")
                    saved.Text = "Напитки"
                    saved.Select(saved.Text.Length, 0)
                    ' In the grid, row 0 sits above the data, so a result above 0 means the saved
                    ' value was loaded into the tree.
                    restored = ModalAnswers.Find(Of C1.Win.C1FlexGrid.C1FlexGrid)(d, "Дерево").FindRow("Чай", 0, 0, False, True, False) > 0
                    ModalAnswers.PickInFilter(d, "По товарам", "Кофе")
                    ' Writes the filter under the same name, and the overwrite question is
                    ' answered Yes.
                    ModalAnswers.Find(Of Button)(d, "Запись_фильтра").PerformClick()
                    left = ModalAnswers.LeaveFilter(d)
                End Sub)
            Using form As New LordaDorForm()
                form.Show()
                ' The filter button is on tab page 1, which must be shown before the button can be
                ' clicked. The dialog it opens is handled by the code registered above.
                ModalAnswers.Find(Of TabControl)(form, "lordaDorTabControl").SelectedIndex = 1
                ModalAnswers.Find(Of Button)(form, "changeFilterButton").PerformClick()
                ModalAnswers.Find(Of Button)(form, "changeButton").PerformClick()
                Assert.True(form.IsDisposed)
            End Using
            Assert.True(restored AndAlso left)
            ' Two values of analytic 1 for filter 1 mean the rewrite kept Чай and added Кофе, and
            ' the join shows the settings point to that filter.
            Assert.Equal(2, ExchangeHost.Scalar(base, "SELECT COUNT(*) FROM [vedkНастройки] v JOIN [Фильтр_в_формах_значения] f ON f.[Код фильтра в форме] = v.[Фильтр] " &
                "WHERE v.[Фильтр] = 1 AND f.[Код аналитики] = 1 AND f.[Наименование] IN (N'Чай', N'Кофе')"))
        End Using
    End Sub

End Class
