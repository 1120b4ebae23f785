' Runs a sequence of check steps on a background worker while its output streams into a text box,
' and shows the outcome when the run ends. The constructor takes the step sequence, and the Load
' handler creates the log adapter and then starts the worker. DoWork walks the steps on the worker
' thread, passing each one the adapter, whose writes are marshalled back to the UI thread.
' RunWorkerCompleted reports an error, a cancellation or the end message, and closing the form
' while the worker is busy asks whether to cancel.
Imports GaldaTix.Utils.Forms

Public Class CheckerForm

    ''' <summary>
    ''' Rejects a null checker before InitializeComponent, so no controls are built for a form that
    ''' cannot run. The end message starts with a default text.
    ''' </summary>
    Public Sub New(ByVal checker As IChecker)
        If checker Is Nothing Then
            Throw New ArgumentNullException("checker")
        End If
        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Me.checker = checker
        Me.endMessageValue = "Проверка закончена."
    End Sub

    Private checker As IChecker
    Private log As CheckerFormLog
    ''' <summary>
    ''' The completion text written after a successful run. The EndMessage setter stores Nothing as
    ''' an empty string, and an empty value writes nothing.
    ''' </summary>
    Private endMessageValue As String

    Public Property SettingsTitle() As String
        Get
            Return Me.titleLabel.Text
        End Get
        Set(ByVal value As String)
            Me.titleLabel.Text = value
        End Set
    End Property

    Public Property SettingsMessage() As String
        Get
            Return Me.settingsTextBox.Text
        End Get
        Set(ByVal value As String)
            Me.settingsTextBox.Text = value
        End Set
    End Property

    Public Property ResultTitle() As String
        Get
            Return Me.resultTitleLabel.Text
        End Get
        Set(ByVal value As String)
            Me.resultTitleLabel.Text = value
        End Set
    End Property

    Public Property EndMessage() As String
        Get
            Return Me.endMessageValue
        End Get
        Set(ByVal value As String)
            Me.endMessageValue = If(value Is Nothing, String.Empty, value)
        End Set
    End Property

    Private Sub CheckerForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The log must exist before the worker starts, because DoWork passes it to every step.
        log = New CheckerFormLog(Me)
        checkerBackgroundWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It rewinds the sequence and runs the steps in order, stopping
    ''' after the first step that returns False or after any step that ends while a cancel is
    ''' pending.
    ''' </summary>
    Private Sub checkerBackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles checkerBackgroundWorker.DoWork
        Me.checker.Reset()
        While Me.checker.MoveNext()
            Dim result As Boolean = Me.checker.Current.DoWork(log)
            ' Holds the result of the last step that ran; for a full run that is True.
            e.Result = result
            ' A failed step is reported as a cancellation, the same way as a user cancel, so the
            ' completed handler shows the cancelled message for both.
            If Not result OrElse Me.checkerBackgroundWorker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If
        End While
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. An error takes priority over cancellation. Only the caption changes
    ''' afterwards, since the button's click always closes the form.
    ''' </summary>
    Private Sub checkerBackgroundWorker_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles checkerBackgroundWorker.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            WriteLineLog("Ошибка:")
            WriteLineLog(e.Error.Message)
        ElseIf e.Cancelled Then
            WriteLineLog("Отменено.")
        Else
            If Not String.IsNullOrEmpty(endMessageValue) Then
                WriteLineLog(endMessageValue)
            End If
        End If
        cancelOrCloseButton.Text = "Закрыть"
    End Sub

    Private Sub cancelOrCloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelOrCloseButton.Click
        Me.Close()
    End Sub

#Region "Log"
    Private Delegate Sub WriteLogDelegate(ByVal text As String)

    ''' <summary>
    ''' When called from the worker thread, it re-invokes itself on the UI thread. Invoke waits
    ''' until the text is appended, so log output keeps its order.
    ''' </summary>
    Private Sub WriteLog(ByVal text As String)
        If logTextBox.InvokeRequired Then
            logTextBox.Invoke(New WriteLogDelegate(AddressOf WriteLog), New Object() {text})
        Else
            logTextBox.AppendText(text)
        End If
    End Sub

    Private Sub WriteLineLog(ByVal text As String)
        If logTextBox.InvokeRequired Then
            logTextBox.Invoke(New WriteLogDelegate(AddressOf WriteLineLog), New Object() {text})
        Else
            logTextBox.AppendText(text & vbNewLine)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' When the user confirms, it requests cancellation and keeps the form open. The worker only
    ''' sees the request after the current step returns.
    ''' </summary>
    Private Sub CheckerForm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If checkerBackgroundWorker.IsBusy AndAlso Me.AskBoxYesNo("Отменить проверку?") = System.Windows.Forms.DialogResult.Yes Then
            WriteLineLog("Отменяю проверку...")
            checkerBackgroundWorker.CancelAsync()
            e.Cancel = True
        End If
    End Sub

#Region "Classes"
    ''' <summary>
    ''' Adapts ISimpleLog for the steps. Every call forwards to the form's thread-safe writers and
    ''' returns the adapter so that calls can be chained.
    ''' </summary>
    Private Class CheckerFormLog
        Implements GaldaTix.Utils.Logging.ISimpleLog

        Public Sub New(ByVal form As CheckerForm)
            Me.form = form
        End Sub

        Private form As CheckerForm

        Public Function Write(ByVal value As String) As GaldaTix.Utils.Logging.ISimpleLog Implements GaldaTix.Utils.Logging.ISimpleLog.Write
            Me.form.WriteLog(value)
            Return Me
        End Function

        ''' <summary>
        ''' Formats before writing. For example, "{0} of {1}" with 2 and 5 writes "2 of 5".
        ''' </summary>
        Public Function Write(ByVal format As String, ByVal ParamArray args() As Object) As GaldaTix.Utils.Logging.ISimpleLog Implements GaldaTix.Utils.Logging.ISimpleLog.Write
            Me.form.WriteLog(String.Format(format, args))
            Return Me
        End Function

        Public Function WriteLine(ByVal value As String) As GaldaTix.Utils.Logging.ISimpleLog Implements GaldaTix.Utils.Logging.ISimpleLog.WriteLine
            Me.form.WriteLineLog(value)
            Return Me
        End Function

        Public Function WriteLine(ByVal format As String, ByVal ParamArray args() As Object) As GaldaTix.Utils.Logging.ISimpleLog Implements GaldaTix.Utils.Logging.ISimpleLog.WriteLine
            Me.form.WriteLineLog(String.Format(format, args))
            Return Me
        End Function

        Public Function WriteLine() As GaldaTix.Utils.Logging.ISimpleLog Implements GaldaTix.Utils.Logging.ISimpleLog.WriteLine
            Me.form.WriteLineLog(String.Empty)
            Return Me
        End Function
    End Class
#End Region
End Class
