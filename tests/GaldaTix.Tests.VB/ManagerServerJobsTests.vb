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

    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ManagerServer_" & Guid.NewGuid().ToString("N").Substring(0, 8))).FullName
    Private ReadOnly bases As New List(Of String)
    Private manager As GaldaTix.MarketManager.menu

    Public Sub Dispose() Implements IDisposable.Dispose
        If manager IsNot Nothing Then manager.Dispose()
        bases.ForEach(AddressOf ManagerHost.DropBase)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Новая база из затравки Маркет (удаляется после теста).</summary>
    Private Function NewBase(ByVal prefix As String) As String
        bases.Add(prefix & "_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        ManagerHost.Sql("master", "CREATE DATABASE [" & bases.Last() & "]")
        Return bases.Last()
    End Function

    ''' <summary>Главное окно, как его показывает второй запуск программы, и щелчок по узлу сервера: открытая справа панель.</summary>
    Private Function OpenServerPanel(ByVal nodeName As String) As Form
        Assert.True(GV.IsInitialized)
        manager = New GaldaTix.MarketManager.menu
        manager.Show()
        manager.StartupNextInstanceHandler(Nothing, Nothing)
        Dim tree As TreeView = Control(Of TreeView)(manager, "trvMenu")
        Dim node As TreeNode = tree.Nodes("Server").Nodes(nodeName)
        node.EnsureVisible()
        GetType(Control).GetMethod("OnMouseClick", NP).Invoke(tree, New Object() {New MouseEventArgs(MouseButtons.Left, 1, node.Bounds.Left + 5, node.Bounds.Top + node.Bounds.Height \ 2, 0)})
        Return manager.OwnedForms.Last()
    End Function

    Private Shared Function Control(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Что делает кнопка "Добавить" с выбранным в диалоге входом: добавляет его и заново строит таблицу.</summary>
    Private Shared Sub AddUser(ByVal form As Form, ByVal login As String)
        GetType(Users).GetMethod("AddNewUser", NP).Invoke(form, New Object() {login})
        GetType(Users).GetMethod("FilleUsersDb", NP).Invoke(form, Nothing)
    End Sub

    <Fact>
    Public Sub UsersAddsLoginGivesItDatabasesAndRemovesIt()
        Dim base As String = NewBase("Пользователи")
        Dim login As String = Environment.MachineName & "\кассир" & Guid.NewGuid().ToString("N").Substring(0, 4)
        Dim form As Form = OpenServerPanel("Users")
        Assert.IsType(Of Users)(form)
        Dim grid As DataGridView = Control(Of DataGridView)(form, "usersDbDataGridView")
        Assert.Contains(base, grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.Name))

        ' Список пользователей домена дает WMI, которого здесь нет: выбранный в диалоге вход форма добавляет сама.
        AddUser(form, login)
        Dim row As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = login)
        Assert.Equal(1, ManagerHost.Sql("master", "SELECT COUNT(*) FROM master.dbo.syslogins WHERE name = @login AND isntuser = 1", New SqlParameter("@login", login)))

        row.Cells(base).Value = True
        Dim user As String = login.Substring(login.IndexOf("\") + 1)
        Assert.Equal(user, ManagerHost.Sql(base, "SELECT u.name FROM sysusers u JOIN sysmembers m ON m.memberuid = u.uid JOIN sysusers r ON r.uid = m.groupuid AND r.name = N'Market_Client' WHERE SUSER_SNAME(u.sid) = @login", New SqlParameter("@login", login)))
        Assert.Equal(1, ManagerHost.Sql(base, "SELECT COUNT(*) FROM [Пользователи] WHERE [Имя пользователя] = @user", New SqlParameter("@user", user)))

        grid.ClearSelection()
        grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = login).Selected = True
        Control(Of Button)(form, "removeUserButton").PerformClick()
        Assert.DoesNotContain(login, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
        Assert.Equal(0, ManagerHost.Sql("master", "SELECT COUNT(*) FROM master.dbo.syslogins WHERE name = @login", New SqlParameter("@login", login)))
        Assert.Equal(0, ManagerHost.Sql(base, "SELECT COUNT(*) FROM sysusers WHERE name = @user", New SqlParameter("@user", user)))
    End Sub

    <Fact>
    Public Sub AnalysisMeasuresLoadRanksItAndSavesAndLoadsTheMeasurement()
        Dim analysisFile As String = Path.Combine(folder, "анализ.azd")
        Dim load As String = "DECLARE @Шаг int SET @Шаг = 0 WHILE @Шаг < 20000 SET @Шаг = @Шаг + 1"
        Dim protocol As Func(Of Object) = Function() ManagerHost.Sql("Market", "SELECT COUNT(*) FROM [Протокол загрузки сервера] WHERE [Текст] = @load", New SqlParameter("@load", load))
        Using answers As New ModalAnswers(ModalAnswers.FileName(analysisFile), ModalAnswers.Yes, ModalAnswers.FileName(analysisFile))
            Dim form As Form = OpenServerPanel("Analysis")
            Assert.IsType(Of SqlServerAnalysis.AnalysisForm)(form)
            Control(Of Button)(form, "clearButton").PerformClick()
            Control(Of Button)(form, "startButton").PerformClick()
            ' Когда протоколирование на сервере идет, нагрузка от другой программы: пакет, занявший процессор сервера
            ' дольше критериев (30 мс).
            Assert.True(ManagerHost.Wait(Function() CInt(ManagerHost.Sql("Market", "SELECT COUNT(*) FROM [Протоколирование] WHERE [Вид] = N'ЦП'")) = 1, 10))
            ManagerHost.Sql("Market", load)
            Assert.True(ManagerHost.Wait(Function() CInt(protocol()) = 1, 30), "Пакет не попал в протокол загрузки")
            Control(Of Button)(form, "stopButton").PerformClick()
            Dim grid = Control(Of C1.Win.C1FlexGrid.C1FlexGrid)(form, "analysisGrid")
            Dim ranking As DataTable = CType(grid.DataSource, DataTable)
            Dim row As DataRow = ranking.Rows.Cast(Of DataRow)().Single(Function(r) CStr(r("Операция")) = load)
            Assert.Equal(1, row("Количество"))
            Assert.True(CInt(row("Суммарное процессорное время")) >= 30)

            Item(form, "saveDataToolStripMenuItem").PerformClick()
            Control(Of Button)(form, "clearButton").PerformClick()
            Assert.Equal(0, protocol())
            Item(form, "loadDataToolStripMenuItem").PerformClick()
            Assert.Equal(1, protocol())
            Dim loaded As DataTable = CType(grid.DataSource, DataTable)
            Assert.Equal(ranking.Rows.Cast(Of DataRow)().Select(Function(r) r.ItemArray), loaded.Rows.Cast(Of DataRow)().Select(Function(r) r.ItemArray))
            answers.AssertAllAnswered()
        End Using
    End Sub

    Private Shared Function Item(ByVal form As Form, ByVal name As String) As ToolStripItem
        Return CType(form.GetType().GetField(name, NP).GetValue(form), ToolStripItem)
    End Function

End Class
