''' <summary>
''' Shows the fields of one event entry and hides instead of closing, so the owning ServicesForm can
''' show it again. The constructor binds the form to that owner, and assigning EventEntry fills the
''' text boxes. The up and down buttons only call the owner's PrevEvent and NextEvent, and the form
''' keeps no list of its own. The copy button builds a labelled text block for the clipboard.
''' </summary>
Public Class EventEntryPropertiesForm
    ''' <summary>
    ''' WM_NCLBUTTONDOWN is the Windows message for a mouse press outside the client area, and
    ''' HTCLOSE is the hit-test code for the close box, carried in WParam.
    ''' </summary>
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    Const HTCLOSE As Integer = 20

    Private serviceFormValue As ServicesForm
    Private eventEntryValue As EventEntryProxy

    Public Sub New(ByVal serviceFormOwner As ServicesForm)
        serviceFormValue = serviceFormOwner
        ' Owner is set before InitializeComponent, so CenterToParent has a parent to center on.
        Me.Owner = serviceFormOwner
        InitializeComponent()
        Me.CenterToParent()
    End Sub

    Public Property EventEntry() As EventEntryProxy
        Get
            Return eventEntryValue
        End Get
        Set(ByVal value As EventEntryProxy)
            ' Nothing is rejected before any box changes, so eventEntryValue and the displayed
            ' text stay in step.
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If
            eventEntryValue = value
            dateTextBox.Text = eventEntryValue.DateString
            timeTextBox.Text = eventEntryValue.TimeString
            eventTypeTextBox.Text = eventEntryValue.EventType
            sourceTextBox.Text = eventEntryValue.EventSource
            messageTextBox.Text = eventEntryValue.EventMessage
        End Set
    End Property

    Private Sub EventEntryPropertiesForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' A close by the user (Alt+F4, or the window manager's close box where no WM_NCLBUTTONDOWN
        ' comes, as under X11) also only hides the form, so the owner can show it again.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Private Sub upButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upButton.Click
        serviceFormValue.PrevEvent()
    End Sub

    Private Sub downButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles downButton.Click
        serviceFormValue.NextEvent()
    End Sub

    Private Sub copyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles copyButton.Click
        Dim eventText As New System.Text.StringBuilder
        ' The copy also includes Category and InstanceId, which the form does not display, and
        ' pads the labels so the values line up in a monospaced font.
        eventText.AppendFormat("Тип события:       {0}", EventEntry.EventType).AppendLine()
        eventText.AppendFormat("Источник события:  {0}", EventEntry.EventSource).AppendLine()
        eventText.AppendFormat("Категория события: {0}", EventEntry.Category).AppendLine()
        eventText.AppendFormat("Код события:       {0}", EventEntry.InstanceId).AppendLine()
        eventText.AppendFormat("Дата:              {0}", EventEntry.DateString).AppendLine()
        eventText.AppendFormat("Время:             {0}", EventEntry.TimeString).AppendLine()
        eventText.AppendFormat("Описание:          {0}", EventEntry.EventMessage).AppendLine()
        System.Windows.Forms.Clipboard.SetText(eventText.ToString)
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' A press on the close box only hides the form and never reaches the base handler, while
        ' every other message passes through unchanged.
        If (m.Msg = WM_NCLBUTTONDOWN) And (m.WParam = New System.IntPtr(HTCLOSE)) Then
            Me.Hide()
        Else
            MyBase.WndProc(m)
        End If
    End Sub
End Class
