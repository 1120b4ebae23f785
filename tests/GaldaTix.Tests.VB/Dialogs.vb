Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports Xunit

''' <summary>
''' Отвечает за пользователя на модальные окна, которые открывают формы менеджера во время теста: окно сообщения
''' запоминает свой текст и закрывается кнопкой «Да» (или «ОК»), окна пароля получают Password, окно проверки
''' (CheckerForm) закрывается, когда проверка закончилась, оставив свой журнал в Logs, диалог другого типа отдается
''' обработчику, заданному через On. Окна ищутся по таймеру, который тикает и во вложенных модальных циклах.
''' </summary>
Friend NotInheritable Class Dialogs
    Implements IDisposable

    ''' <summary>Тексты показанных окон сообщений по порядку.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>Журналы закрытых окон проверки по порядку.</summary>
    Public ReadOnly Logs As New List(Of String)
    ''' <summary>Пароль для окон пароля и его подтверждения.</summary>
    Public Password As String
    Private ReadOnly handlers As New Dictionary(Of Type, Action(Of Form))
    Private ReadOnly answered As New HashSet(Of Form)
    Private WithEvents timer As New System.Windows.Forms.Timer With {.Interval = 100}

    Public Sub New()
        [On](Of ConfirmPasswordForm)(
            Sub(f)
                Find(Of TextBox)(f, "txtPassword").Text = Password
                Find(Of Button)(f, "btnOk").PerformClick()
            End Sub)
        [On](Of UserPasswordForm)(
            Sub(f)
                Find(Of TextBox)(f, "passwordTextBox").Text = Password
                Find(Of TextBox)(f, "confirmPasswordTextBox").Text = Password
                Find(Of Button)(f, "okButton").PerformClick()
            End Sub)
        [On](Of CheckerForm)(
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

    ''' <summary>Обработчик диалога типа T: вызывается один раз, когда диалог показан.</summary>
    Public Sub [On](Of T As Form)(ByVal handler As Action(Of T))
        handlers(GetType(T)) = Sub(f) handler(DirectCast(f, T))
    End Sub

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse Not f.Modal OrElse answered.Contains(f) Then Continue For
            Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                answered.Add(f)
                Messages.Add(CStr(text.GetValue(f)))
                Dim buttons = CType(f.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), MessageBoxButtons)
                f.DialogResult = If(buttons = MessageBoxButtons.YesNo OrElse buttons = MessageBoxButtons.YesNoCancel, DialogResult.Yes, DialogResult.OK)
            ElseIf handlers.ContainsKey(f.GetType()) Then
                answered.Add(f)
                f.BeginInvoke(handlers(f.GetType()), f)
            End If
        Next
    End Sub

    ''' <summary>Обрабатывает сообщения окон, пока условие не выполнится (не дольше заданного).</summary>
    Public Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 60)
        Dim until As Date = Now.AddSeconds(seconds)
        While Not condition()
            Assert.True(Now < until, "Не дождались")
            Application.DoEvents()
            Thread.Sleep(50)
        End While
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
End Class
