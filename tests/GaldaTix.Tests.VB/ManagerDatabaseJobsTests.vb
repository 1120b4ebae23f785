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

    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ManagerJobs_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly bases As New List(Of String)
    Private manager As GaldaTix.MarketManager.menu

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If manager IsNot Nothing Then manager.Dispose()
        SqlConnection.ClearAllPools()
        For Each base As String In bases
            Run("master", "IF DB_ID(@base) IS NOT NULL BEGIN EXEC (N'ALTER DATABASE [' + @base + N'] SET SINGLE_USER WITH ROLLBACK IMMEDIATE') EXEC (N'DROP DATABASE [' + @base + N']') END", New SqlParameter("@base", base))
        Next
        Directory.Delete(folder, True)
    End Sub

#Region "Помощники"

    ''' <summary>Новая база из затравки Маркет (удаляется после теста).</summary>
    Private Function NewBase(ByVal prefix As String) As String
        Dim base As String = prefix & "_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        bases.Add(base)
        Run("master", "CREATE DATABASE [" & base & "]")
        Return base
    End Function

    Private Shared Function Run(ByVal base As String, ByVal sql As String, ByVal ParamArray parameters() As SqlParameter) As Object
        Using connection = DbUtils.CreateServiceConnection(base)
            connection.Open()
            Return connection.ExecuteScalar(sql, parameters)
        End Using
    End Function

    ''' <summary>Главное окно, как его загружает App.Main и показывает второй запуск программы.</summary>
    Private Function OpenManager() As GaldaTix.MarketManager.menu
        Assert.True(GV.IsInitialized)
        manager = New GaldaTix.MarketManager.menu
        manager.Show()
        manager.StartupNextInstanceHandler(Nothing, Nothing)
        Return manager
    End Function

    Private Function Tree() As TreeView
        Return Control(Of TreeView)(manager, "trvMenu")
    End Function

    Private Function BaseNode(ByVal base As String) As TreeNode
        Return Tree().Nodes("Server").Nodes("Bases").Nodes.Cast(Of TreeNode)().Single(Function(n) CStr(n.Tag) = base)
    End Function

    Private Shared Sub Raise(ByVal target As Object, ByVal method As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(method, NP).Invoke(target, New Object() {e})
    End Sub

    ''' <summary>Щелчок мышью по узлу дерева; открытая справа панель.</summary>
    Private Function ClickNode(ByVal node As TreeNode) As Form
        node.EnsureVisible()
        Dim center As New Drawing.Point(node.Bounds.Left + 5, node.Bounds.Top + node.Bounds.Height \ 2)
        Raise(Tree(), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, center.X, center.Y, 0))
        Return manager.OwnedForms.LastOrDefault()
    End Function

    ''' <summary>Пункт контекстного меню узла (правая кнопка мыши на узле); открытая справа панель.</summary>
    Private Function ContextItem(ByVal node As TreeNode, ByVal text As String) As Form
        node.EnsureVisible()
        Dim point As New Drawing.Point(node.Bounds.Left + 5, node.Bounds.Top + 2)
        Raise(Tree(), "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, point.X, point.Y, 0))
        Dim strip As ContextMenuStrip = Tree().ContextMenuStrip
        strip.Show(Tree(), point)
        Dim item As ToolStripItem = strip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = text)
        GetType(ToolStrip).GetMethod("OnItemClicked", NP).Invoke(strip, New Object() {New ToolStripItemClickedEventArgs(item)})
        Return manager.OwnedForms.LastOrDefault()
    End Function

    Private Shared Function Control(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Член формы, который не элемент управления (компонент, закрытый метод).</summary>
    Private Shared Function Member(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim m As MemberInfo = target.GetType().GetMember(name, NP).First()
        If TypeOf m Is PropertyInfo Then Return CType(m, PropertyInfo).GetValue(target)
        If TypeOf m Is FieldInfo Then Return CType(m, FieldInfo).GetValue(target)
        Return CType(m, MethodInfo).Invoke(target, args)
    End Function

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 60)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

#End Region

    <Fact>
    Public Sub PropertiesShowTheDatabaseWithItsFreeSpace()
        Dim base As String = NewBase("Свойства")
        OpenManager()
        Dim node As TreeNode = BaseNode(base)
        Assert.Equal({"Сохранить", "Отключить", "Выполнить скрипт", "Обмен с КПК", "Обмен с ""ST-Чикаго""", "Обмен с ""ВЕДК""", "Веб магазины", "Схемы обмена"},
                     node.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())

        Dim info As String = Control(Of RichTextBox)(ClickNode(node), "infoRichTextBox").Text
        Assert.Contains("База данных -- " & base, info)
        Assert.Matches("Доступно Мб -- \d", info)
    End Sub

    <Fact>
    Public Sub BackupFromContextMenuWritesRestorableFileAndCopiesIt()
        Dim base As String = NewBase("Сохранение")
        Run(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (N'до копии')")
        OpenManager()
        Dim bakFile As String = Path.Combine(folder, base & ".BAK")
        Dim copyFile As String = Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "съемный")).FullName, base & ".BAK")

        Dim form As Form = ContextItem(BaseNode(base), "Сохранить")
        Assert.IsType(Of BackupDbForm)(form)
        Dim progress As ProgressBar = Control(Of ProgressBar)(form, "prbBak")
        Control(Of TextBox)(form, "txtBakFileName").Text = bakFile
        Control(Of CheckBox)(form, "cbxSaveToRemovable").Checked = True
        ' Съемного диска здесь нет: форма копирования копирует своим же обработчиком в папку.
        Using answers As New ModalAnswers(Sub(f) CType(Member(f, "bwrCopy"), System.ComponentModel.BackgroundWorker).RunWorkerAsync(copyFile),
                                          ModalAnswers.Yes)
            Control(Of Button)(form, "btnDone").PerformClick()
            answers.AssertAllAnswered()
            Assert.Equal({"Сохранение базы на съемный носитель", "Файл сохранен."}, answers.Shown)
        End Using

        Assert.Equal(100, progress.Value)
        Assert.Equal(File.ReadAllBytes(bakFile), File.ReadAllBytes(copyFile))
        Dim restored As String = base & "_копия"
        bases.Add(restored)
        Run("master", "RESTORE DATABASE [" & restored & "] FROM DISK = @file WITH MOVE @data TO @dataFile, MOVE @log TO @logFile",
            New SqlParameter("@file", bakFile), New SqlParameter("@data", base), New SqlParameter("@dataFile", Path.Combine(folder, "копия.mdf")),
            New SqlParameter("@log", base & "_log"), New SqlParameter("@logFile", Path.Combine(folder, "копия_log.ldf")))
        Assert.Equal("до копии", Run(restored, "SELECT [Имя пользователя] FROM [Пользователи]"))
    End Sub

    <Fact>
    Public Sub DetachListsConnectionsDisconnectsThemAndDetaches()
        Dim base As String = NewBase("Отключение")
        OpenManager()
        Dim connections As New List(Of SqlConnection)
        For Each computer As String In {"PC1", "PC2", "PC3"}
            Dim builder As New SqlConnectionStringBuilder(DbUtils.CreateServiceConnectionString(base)) With {.WorkstationID = computer, .Pooling = False}
            connections.Add(New SqlConnection(builder.ConnectionString))
            connections.Last().Open()
        Next
        ' PC3 работает с таблицами (открыта транзакция): его не отключают.
        connections(2).ExecuteNonQuery("BEGIN TRANSACTION UPDATE [Пользователи] SET [Администратор] = 0")
        Dim computers As Func(Of DataGridView, String()) = Function(g) g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).OrderBy(Function(x) x).ToArray()

        Dim form As Form = ContextItem(BaseNode(base), "Отключить")
        Assert.IsType(Of DetachDbForm)(form)
        Dim grid As DataGridView = Control(Of DataGridView)(form, "connectionsDataGridView")
        ' Кроме них, в списке и соединения самого Менеджера (его компьютер) из пула.
        Assert.Equal({"PC1", "PC2", "PC3"}, computers(grid).Intersect({"PC1", "PC2", "PC3"}))
        Using answers As New ModalAnswers(ModalAnswers.Yes, ModalAnswers.Yes, ModalAnswers.Yes)
            grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = "PC2").Selected = True
            CType(Member(form, "disconnectUserToolStripMenuItem"), ToolStripItem).PerformClick()
            Assert.Equal({"PC1", "PC3"}, computers(grid).Intersect({"PC1", "PC2", "PC3"}))

            Control(Of Button)(form, "resetAllConnectionsButton").PerformClick()
            Assert.Equal({"PC3"}, computers(grid))
            Control(Of Button)(form, "detachDatabaseButton").PerformClick()

            connections(2).ExecuteNonQuery("ROLLBACK TRANSACTION")
            Control(Of Button)(form, "resetAllConnectionsButton").PerformClick()
            Control(Of Button)(form, "detachDatabaseButton").PerformClick()
            answers.AssertAllAnswered()
            Assert.Matches("^Пользователь .+ отключен\.$", answers.Shown(0))
            Assert.Equal({"Остались активные подключения к базе", "База успешно отключена"}, answers.Shown.Skip(1))
        End Using
        Assert.Equal(0, Run("master", "SELECT COUNT(*) FROM master.dbo.sysdatabases WHERE name = @base", New SqlParameter("@base", base)))
        Assert.DoesNotContain(base, Tree().Nodes("Server").Nodes("Bases").Nodes.Cast(Of TreeNode)().Select(Function(n) CStr(n.Tag)))
        connections.ForEach(Sub(c) c.Dispose())
    End Sub

    <Fact>
    Public Sub ScriptRunsOnTheDatabaseAndIsLoadedAndSavedAsFile()
        Dim base As String = NewBase("Скрипт")
        OpenManager()
        Dim scriptFile As String = Path.Combine(folder, "скрипт.sql"), savedFile As String = Path.Combine(folder, "сохранен.sql")
        File.WriteAllText(scriptFile, "CREATE TABLE [Проба] ([Имя] nvarchar(20))" & vbCrLf & "INSERT INTO [Проба] VALUES (N'Кириллица')" & vbCrLf & "SELECT [Имя] FROM [Проба]",
                          Text.Encoding.GetEncoding(1251))

        Dim form As Form = ClickNode(BaseNode(base).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Выполнить скрипт"))
        Using answers As New ModalAnswers(ModalAnswers.FileName(scriptFile), ModalAnswers.Yes, ModalAnswers.FileName(savedFile))
            Control(Of Button)(form, "Loads").PerformClick()
            Control(Of Button)(form, "execute").PerformClick()
            Control(Of Button)(form, "Save").PerformClick()
            answers.AssertAllAnswered()
            Assert.True("Скрипт успешно выполнен" = answers.Shown(1), answers.Shown(1))
        End Using

        Assert.Equal({"Имя" & vbTab, "Кириллица" & vbTab}, Control(Of ListBox)(form, "queryResults").Items.Cast(Of String)().ToArray())
        Assert.Equal(1, Run(base, "SELECT COUNT(*) FROM [Проба]"))
        Assert.Equal(File.ReadAllBytes(scriptFile), File.ReadAllBytes(savedFile))
    End Sub

    <Fact>
    Public Sub AttachFindsTheLogAndNameFromTheDataFile()
        Dim base As String = NewBase("Подключение")
        Run(base, "INSERT INTO [Пользователи] ([Имя пользователя]) VALUES (N'в файле')")
        Dim dataFile As String = CStr(Run(base, "SELECT filename FROM sysfiles WHERE fileid = 1"))
        SqlConnection.ClearAllPools()
        Run("master", "EXEC sp_detach_db @base", New SqlParameter("@base", base))
        OpenManager()

        Dim form As Form = ClickNode(Tree().Nodes("Server").Nodes("Attach"))
        Using answers As New ModalAnswers(ModalAnswers.FileName(dataFile), ModalAnswers.Yes)
            Control(Of Button)(form, "btnOpenMdfFile").PerformClick()
            Assert.Equal(base, Control(Of TextBox)(form, "txtBaseName").Text)
            Control(Of Button)(form, "btnDone").PerformClick()
            answers.AssertAllAnswered()
            Assert.Equal("База " & base & " успешно подключена.", answers.Shown(1))
        End Using
        Assert.Equal("в файле", Run(base, "SELECT [Имя пользователя] FROM [Пользователи]"))
        Assert.Equal("FULL", Run("master", "SELECT recovery_model_desc FROM sys.databases WHERE name = @base", New SqlParameter("@base", base)))
        Assert.NotNull(BaseNode(base))
    End Sub

End Class
