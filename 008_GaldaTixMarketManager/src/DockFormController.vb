''' <summary>
''' Обеспечивает "прицепление" дочернего окна к основному
''' </summary>
Public NotInheritable Class DockFormController
    ''' <summary>
    ''' Distance in pixels within which the right form snaps to the main form. It is compared with a
    ''' strict "&lt;", so an offset of 19 snaps and 20 does not.
    ''' </summary>
    Private Const DockSize As Integer = 20
    Private mainFormValue As menu
    Private rightFormValue As System.Windows.Forms.Form
    ''' <summary>
    ''' True only while MoveRightForm sets the right form's Location. The Move event that this
    ''' raises reaches DockRightForm(), which then returns at once instead of recomputing the dock.
    ''' </summary>
    Private parentMoving As Boolean
    ''' <summary>
    ''' True only after DockRightForm() has aligned both the left and top edges. MoveRightForm makes
    ''' the right form follow the main form only while this is set.
    ''' </summary>
    Private haveDockedForm As Boolean
    ''' <summary>
    ''' Guards DockRightForm() against re-entering itself when its own Location assignment raises
    ''' the right form's Move event.
    ''' </summary>
    Private dockFormChangeLocation As Boolean

    ''' <summary>
    ''' Запоминание главного окна и поделючение обработчиков на его
    ''' события
    ''' </summary>
    Public Sub New(ByVal mainForm As menu)
        If mainForm Is Nothing Then
            Throw New ArgumentNullException("mainForm")
        End If

        mainFormValue = mainForm
        SubscribeMainFormEvents()
    End Sub

    ''' <summary>
    ''' Фрейм, прикрепленный справа
    ''' </summary>
    Public ReadOnly Property RightForm() As Object
        Get
            Return rightFormValue
        End Get
    End Property

    ''' <summary>
    ''' Replaces any attached form. The old form's handlers are removed first, and the docked state
    ''' is reset. The new form is not positioned here; it snaps on its next Move.
    ''' </summary>
    Public Sub DockRightForm(ByVal frm As Form)
        If frm Is Nothing Then
            Throw New ArgumentNullException("frm")
        End If

        UnsubscribeRightFormEvents()
        haveDockedForm = False
        rightFormValue = frm
        SubscribeRightFormEvents()
    End Sub

    Private Sub mainFormValue_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        If (rightFormValue IsNot Nothing) Then
            UnsubscribeRightFormEvents()
        End If
        ' This also clears mainFormValue, so the controller stops responding to either form once
        ' the main form closes.
        UnsubscribeMainFormEvents()
    End Sub

    Private Sub mainFormValue_Move(ByVal sender As Object, ByVal e As System.EventArgs)
        MoveRightForm()
    End Sub

    Private Sub mainFormValue_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        MoveRightForm()
    End Sub

    Private Sub rightFormValue_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        UnsubscribeRightFormEvents()
    End Sub

    Private Sub rightFormValue_Move(ByVal sender As Object, ByVal e As System.EventArgs)
        DockRightForm()
    End Sub

    Private Sub SubscribeMainFormEvents()
        AddHandler mainFormValue.FormClosed, AddressOf mainFormValue_FormClosed
        AddHandler mainFormValue.Move, AddressOf mainFormValue_Move
        AddHandler mainFormValue.Resize, AddressOf mainFormValue_Resize
    End Sub

    Private Sub UnsubscribeMainFormEvents()
        RemoveHandler mainFormValue.Resize, AddressOf mainFormValue_Resize
        RemoveHandler mainFormValue.Move, AddressOf mainFormValue_Move
        RemoveHandler mainFormValue.FormClosed, AddressOf mainFormValue_FormClosed

        mainFormValue = Nothing
    End Sub

    Private Sub SubscribeRightFormEvents()
        If rightFormValue IsNot Nothing Then ' подключение обработчиков могло не сработать при загрузке формы
            AddHandler rightFormValue.FormClosed, AddressOf rightFormValue_FormClosed
            AddHandler rightFormValue.Move, AddressOf rightFormValue_Move
        End If
    End Sub

    Private Sub UnsubscribeRightFormEvents()
        If rightFormValue IsNot Nothing Then
            RemoveHandler rightFormValue.Move, AddressOf rightFormValue_Move
            RemoveHandler rightFormValue.FormClosed, AddressOf rightFormValue_FormClosed

            ' Clearing the field lets MoveRightForm and SubscribeRightFormEvents treat the
            ' controller as having no attached form.
            rightFormValue = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Перемещение прикрепленного с правой стороны окна вместе
    ''' с основным
    ''' </summary>
    Private Sub MoveRightForm()
        If rightFormValue IsNot Nothing AndAlso _
                rightFormValue.Visible AndAlso _
                haveDockedForm Then
            parentMoving = True
            ' The right form's left edge is placed at the main form's right edge and its top is
            ' aligned. For example, a main form with Right=500 and Top=100 puts the right form at
            ' (500,100).
            rightFormValue.Location = New Point(mainFormValue.Right, mainFormValue.Top)
            parentMoving = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on every Move of the right form. Suppose the main form has Right=500, Top=100 and
    ''' Bottom=600. A form at (510,112) is within 20 on both axes, so it becomes (500,100) and is
    ''' docked. A form at (510,300) only has X snapped to 500; it stays undocked and will not follow
    ''' the main form.
    ''' </summary>
    Private Sub DockRightForm()
        If dockFormChangeLocation OrElse parentMoving Then
            Return
        End If

        haveDockedForm = False
        ' Point is a structure, so this is a copy. Changes reach the form only through the
        ' assignment below.
        Dim location As Point = rightFormValue.Location
        ' Правый нижний угол окна не должен пересекаться с "прицепляемой" формой (Подразумевается шерстка в правом нижнем углу)
        Dim bottom As Integer = location.Y + rightFormValue.Height

        ' When X is 20 or more away, nothing is moved and haveDockedForm stays False.
        If Math.Abs(location.X - mainFormValue.Right) < DockSize Then
            ' Если расстояние между кнопкой и меню меньше расстояния прилипания
            If Math.Abs(location.Y - mainFormValue.Top) < DockSize Then
                ' Прилипание окон
                location.X = mainFormValue.Right
                location.Y = mainFormValue.Top
                haveDockedForm = True
            ElseIf (location.Y < mainFormValue.Bottom And location.Y > mainFormValue.Top) OrElse _
                   (bottom < mainFormValue.Bottom And bottom > mainFormValue.Top) Then
                location.X = mainFormValue.Right
            End If

            ' The Location is written only when it changed, which avoids raising a needless Move
            ' event.
            If rightFormValue.Location <> location Then
                dockFormChangeLocation = True
                rightFormValue.Location = location
                dockFormChangeLocation = False
            End If
        End If
    End Sub
End Class
