Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GaldaTix.MarketService.Remoting
Imports Xunit

' Формы и IPC менеджера общие на процесс (GV, один хост на порт): тесты сборки идут по одному.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Хост служб (bin/MarketService) дочерним процессом во временной копии своей папки с DLL служб MarketBackup и
''' LordaDor; журнал событий Mono у хоста и теста общий, файлами во временной папке (MONO_EVENTLOG_TYPE).
''' </summary>
Public NotInheritable Class ManagerHost
    Implements IDisposable

    Private Shared ReadOnly OtherServices As String() = {"GaldaTix.ChicagoExchange.dll", "GaldaTix.MarketExchange.dll", "GaldaTix.PdaExchange.dll", "GaldaTix.WebMagazinSync.dll"}
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ManagerHost_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly process As Process

    Public Sub New()
        Dim source As String = Path.GetDirectoryName(GetType(ManagerHost).Assembly.Location)
        Do Until File.Exists(Path.Combine(source, "bin", "MarketService", "GaldaTix.MarketService.exe"))
            source = Path.GetDirectoryName(source.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Directory.CreateDirectory(folder)
        For Each file As String In Directory.GetFiles(Path.Combine(source, "bin", "MarketService"))
            If Not OtherServices.Contains(Path.GetFileName(file)) Then IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(folder, "eventlog"))
        Dim start As New ProcessStartInfo("mono", "GaldaTix.MarketService.exe") With {.WorkingDirectory = folder, .UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        process = Diagnostics.Process.Start(start)
        For Each name As String In {"MarketBackup", "LordaDor"}
            Assert.True(Wait(Function() Running(Service(name)), 60), "Хост не запустил службу " & name)
        Next
    End Sub

    ''' <summary>Служба хоста по имени, через его ServiceManager; Nothing, пока хост не отвечает.</summary>
    Public Function Service(ByVal name As String) As IService
        Try
            Dim manager = DirectCast(Activator.GetObject(GetType(IServiceManager), "ipc://GaldaTix.MarketServices/ServiceManager"), IServiceManager)
            For Each s As IService In manager.GetServices(False)
                Dim serviceName As String = Nothing
                s.GetName(serviceName)
                If serviceName = name Then Return s
            Next
        Catch ex As Exception When Not process.HasExited
        End Try
        Return Nothing
    End Function

    Public Shared Function Running(ByVal service As IService) As Boolean
        Dim result As Boolean
        Return service IsNot Nothing AndAlso service.GetRunning(result).IsSuccess AndAlso result
    End Function

    ''' <summary>Крутит очередь сообщений форм, пока условие не выполнится (не дольше seconds).</summary>
    Public Shared Function Wait(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Application.DoEvents()
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not process.HasExited Then process.Kill()
        process.WaitForExit(10000)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Запрос к базе на замене SQL Server соединением менеджера (без пула): первое значение результата.</summary>
    Public Shared Function Sql(ByVal base As String, ByVal text As String, ByVal ParamArray parameters() As System.Data.SqlClient.SqlParameter) As Object
        Using connection As New System.Data.SqlClient.SqlConnection(GaldaTix.Utils.BuildServiceConnectionString(Environment.MachineName, base))
            connection.Open()
            Return GaldaTix.Utils.Db.MsSqlExtension.ExecuteScalar(connection, text, parameters)
        End Using
    End Function

    ''' <summary>Удаляет базу, если она есть, отключив ее пользователей (пул соединений очищается).</summary>
    Public Shared Sub DropBase(ByVal base As String)
        System.Data.SqlClient.SqlConnection.ClearAllPools()
        Sql("master", "IF DB_ID(@base) IS NOT NULL BEGIN EXEC (N'ALTER DATABASE [' + @base + N'] SET SINGLE_USER WITH ROLLBACK IMMEDIATE') EXEC (N'DROP DATABASE [' + @base + N']') END",
            New System.Data.SqlClient.SqlParameter("@base", base))
    End Sub

End Class

''' <summary>
''' Отвечает на модальные окна, которые открывает проверяемый код: каждое новое модальное окно получает
''' следующее действие по порядку (таймер форм идет и в модальном цикле). Окно сверх ожидаемых получает обработчик
''' своего типа (On; окна пароля получают Password, окно проверки CheckerForm закрывается, когда проверка закончилась,
''' оставив журнал в Logs), сообщение при YesToMessages — кнопку «Да» (или «ОК»); иначе оно закрывается.
''' </summary>
Public NotInheritable Class ModalAnswers
    Implements IDisposable

    Private ReadOnly answers As Queue(Of Action(Of Form))
    Private ReadOnly handled As New List(Of Form), seen As New Dictionary(Of Form, DateTime)
    Private WithEvents timer As New System.Windows.Forms.Timer With {.Interval = 100}
    ''' <summary>Тексты показанных окон (сообщений), по порядку.</summary>
    Public ReadOnly Shown As New List(Of String)

    ''' <summary>Журналы закрытых окон проверки по порядку.</summary>
    Public ReadOnly Logs As New List(Of String)
    ''' <summary>Пароль для окон пароля и его подтверждения.</summary>
    Public Password As String
    ''' <summary>Окна сообщений сверх ожидаемых получают «Да» (или «ОК»), а не закрываются.</summary>
    Public YesToMessages As Boolean
    Private ReadOnly handlers As New Dictionary(Of Type, Action(Of Form))

    Public Sub New(ByVal ParamArray actions As Action(Of Form)())
        answers = New Queue(Of Action(Of Form))(actions)
        [On](Of GaldaTix.MarketManager.ConfirmPasswordForm)(
            Sub(f)
                Find(Of TextBox)(f, "txtPassword").Text = Password
                Find(Of Button)(f, "btnOk").PerformClick()
            End Sub)
        [On](Of GaldaTix.MarketManager.UserPasswordForm)(
            Sub(f)
                Find(Of TextBox)(f, "passwordTextBox").Text = Password
                Find(Of TextBox)(f, "confirmPasswordTextBox").Text = Password
                Find(Of Button)(f, "okButton").PerformClick()
            End Sub)
        [On](Of GaldaTix.MarketManager.CheckerForm)(
            Sub(f)
                Dim close As Button = Find(Of Button)(f, "cancelOrCloseButton")
                Dim done As Action =
                    Sub()
                        Logs.Add(Find(Of TextBox)(f, "logTextBox").Text)
                        close.PerformClick()
                    End Sub
                If close.Text = "Закрыть" Then done() Else AddHandler close.TextChanged, Sub() done()
            End Sub)
        timer.Start()
    End Sub

    ''' <summary>Обработчик окна типа T сверх ожидаемых по порядку: вызывается один раз, когда окно показано.</summary>
    Public Sub [On](Of T As Form)(ByVal handler As Action(Of T))
        handlers(GetType(T)) = Sub(f) handler(DirectCast(f, T))
    End Sub

    Public Shared ReadOnly Yes As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.Yes

    ''' <summary>Диалог файла: имя файла и кнопка "Открыть"/"Сохранить".</summary>
    Public Shared Function FileName(ByVal path As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   CType(f.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Все ожидаемые окна были и лишних не было.</summary>
    Public Sub AssertAllAnswered()
        Assert.True(answers.Count = 0 AndAlso Not Shown.Contains(Nothing), String.Join(" | ", Shown))
    End Sub

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        Dim forms = Application.OpenForms.Cast(Of Form)().ToArray()
        ' Текст окна сообщения (Nothing у других окон).
        Dim messageText As Func(Of Form, FieldInfo) = Function(m) m.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Окно, чья загрузка открыла сообщение, отвечает после его закрытия.
        Dim messageOpen As Boolean = forms.Any(Function(m) m.Visible AndAlso messageText(m) IsNot Nothing)
        For Each f As Form In forms
            Dim text As FieldInfo = messageText(f)
            ' Окну отвечают через полсекунды: Mono показывает его, прокачивая сообщения, еще до модального цикла.
            If f.Modal AndAlso f.Visible AndAlso Not handled.Contains(f) AndAlso seen.ContainsKey(f) AndAlso DateTime.Now > seen(f).AddMilliseconds(500) AndAlso
                    (text IsNot Nothing OrElse Not messageOpen) Then
                handled.Add(f)
                Shown.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                Dim answer As Action(Of Form) = Nothing
                If answers.Count > 0 Then
                    answer = answers.Dequeue()
                ElseIf handlers.ContainsKey(f.GetType()) Then
                    answer = handlers(f.GetType())
                ElseIf YesToMessages AndAlso text IsNot Nothing Then
                    Dim buttons = CType(f.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), MessageBoxButtons)
                    Dim result = If(buttons = MessageBoxButtons.YesNo OrElse buttons = MessageBoxButtons.YesNoCancel, DialogResult.Yes, DialogResult.OK)
                    answer = Sub(m) m.DialogResult = result
                End If
                If answer Is Nothing Then
                    Shown.Add(Nothing)
                    f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                Else
                    f.BeginInvoke(New MethodInvoker(Sub() answer(f)))
                End If
            ElseIf f.Modal AndAlso f.Visible AndAlso Not seen.ContainsKey(f) Then
                seen.Add(f, DateTime.Now)
            End If
        Next
    End Sub

    ''' <summary>Выбор пользователя в списке: строка index и событие SelectionChangeCommitted, как от мыши.</summary>
    Public Shared Sub Pick(ByVal combo As ComboBox, ByVal index As Integer)
        combo.SelectedIndex = index
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(combo, {EventArgs.Empty})
    End Sub

    ''' <summary>Управление формы, которое держит ее поле (у управлений без имени).</summary>
    Public Shared Function Field(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return DirectCast(form.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function

    ''' <summary>Управление формы по имени.</summary>
    Public Shared Function Find(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub

    ''' <summary>Диалог фильтра 002: строка аналитики в дереве, как мышью, и отметка записи value в ее списке.</summary>
    Public Shared Sub PickInFilter(ByVal dialog As Form, ByVal analytics As String, ByVal value As String)
        Dim tree = Find(Of C1.Win.C1FlexGrid.C1FlexGrid)(dialog, "Дерево"), list = Find(Of C1.Win.C1FlexGrid.C1FlexGrid)(dialog, "Список")
        tree.Row = tree.FindRow(analytics, 0, 0, False, True, False)
        list.Rows(list.FindRow(value, 1, 1, False, True, False)).Selected = True
    End Sub

    ''' <summary>«Выход» диалога фильтра; False, если он не закрылся (тогда диалог закрывается без проверки полей).</summary>
    Public Shared Function LeaveFilter(ByVal dialog As Form) As Boolean
        Find(Of Button)(dialog, "Выход").PerformClick()
        If Not dialog.Visible Then Return True
        dialog.DialogResult = DialogResult.Cancel
        Return False
    End Function

End Class
