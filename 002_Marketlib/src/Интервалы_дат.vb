Imports C1.Win.C1List

Public Class Интервалы_дат
    ''' <summary>
    ''' Reused: first as the dialog's position, then as the pointer position.
    ''' </summary>
    Private p As Point  'точка (положение) выпадающей формы
    'Переменные окна-родителя
    Private Parent_Form As System.Windows.Forms.Form             'форма, на которой будем отображать календарь
    Private Parent_Page As System.Windows.Forms.TabPage          'таб-страница, на которой будем отображать календарь
    'Переменные объектов родительской формы
    Private ctrl As Control                                      'текущий обьект формы или страницы, где отображается интерфейс
    Private curs As Cursor                                       'курсор мыши
    Private Parent_НачальнаяДата, Parent_КонечнаяДата As Control 'текстовые поля (даты границ)

    'обработчик события загрузки формы
    Private Sub Интервалы_дат_Load(ByVal sender As System.Object, _
                        ByVal e As System.EventArgs) Handles MyBase.Load
        ' An empty parent field leaves the calendar on its default date. Non-empty text must
        ' convert to a date in the current culture, or the conversion throws.
        If Parent_НачальнаяДата.Text <> String.Empty Then НачальнаяДата.SetDate(Parent_НачальнаяДата.Text)
        If Parent_КонечнаяДата.Text <> String.Empty Then КонечнаяДата.SetDate(Parent_КонечнаяДата.Text)
        Текущие.BackColor = Color.Transparent
        Предыдущие.BackColor = Color.Transparent
    End Sub

    'Обработчик события ухода мышки из формы
    Private Sub Интервалы_дат_MouseLeave(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles MyBase.MouseLeave

        ' MouseLeave also fires when the pointer moves from the form onto one of its controls. The
        ' window under the pointer is therefore checked before closing.
        Dim hwnd As Integer = Главный.Дескриптор_окна_под_курсором() 'получим дескриптор окна под мышкой
        For Each ctrl In Me.Controls                        'проверяем все элементы формы
            If hwnd = ctrl.Handle Then Exit Sub   'если курсор на одном из элементов формы, то выходим, иначе закрываем форму
        Next ctrl
        Me.Close()         'закрываем форму, если курсор вышел за ее пределы
    End Sub

    'конструктор форм, вызываемых из форм
    Public Sub New(ByVal f As System.Windows.Forms.Form)
        InitializeComponent()

        Parent_Form = f  'определяем родительскую форму
        ' The parent must hold direct child controls named exactly НачальнаяДата and КонечнаяДата.
        ' Controls looks them up by Name and returns Nothing otherwise, and the position code
        ' below then fails.
        Parent_НачальнаяДата = Parent_Form.Controls("НачальнаяДата")   'определяем родительский обьект НачальнаяДата
        Parent_КонечнаяДата = Parent_Form.Controls("КонечнаяДата")     'определяем родительский обьект КонечнаяДата

        'задаем положение попап-формы под полями НачальнаяДата и КонечнаяДата
        p = Parent_Form.PointToScreen(Parent_НачальнаяДата.Location)
        p.Y += Parent_НачальнаяДата.Height
        Dim area As Rectangle = SystemInformation.WorkingArea  'получим размер раб. области экрана
        ' Shifts the dialog left or up so it stays within the working area.
        If p.X + Me.Width > area.Width Then p.X = area.Width - Me.Width         'если непомещается справа восстанавливаем
        If p.Y + Me.Height > area.Height Then p.Y = area.Height - Me.Height     'если непомещается снизу восстанавливаем
        Me.Location = p 'устанавливаем форму в расчитанное место

        ' Puts the pointer 100 pixels right and down from the dialog's corner, inside it, so
        ' leaving the dialog later triggers the close in MouseLeave.
        p.X += 100
        p.Y += 100
        Windows.Forms.Cursor.Position = p

        НачальнаяДата.ShowToday = False      'запрещаем отображение сегодняшней даты на календарях
        НачальнаяДата.ShowTodayCircle = False
        КонечнаяДата.ShowToday = False
        КонечнаяДата.ShowTodayCircle = False
    End Sub
    'конструктор форм, вызываемых из таб-страниц
    Public Sub New(ByVal f As System.Windows.Forms.TabPage)
        InitializeComponent()

        Parent_Page = f  'определяем родительскую страницу
        ' Same requirement as for a parent form: both named fields must be direct children of the
        ' page.
        Parent_НачальнаяДата = Parent_Page.Controls("НачальнаяДата")   'определяем родительский обьект НачальнаяДата
        Parent_КонечнаяДата = Parent_Page.Controls("КонечнаяДата")     'определяем родительский обьект КонечнаяДата

        'задаем положение попап-формы под полями НачальнаяДата и КонечнаяДата
        p = Parent_Page.PointToScreen(Parent_НачальнаяДата.Location)
        p.Y += Parent_НачальнаяДата.Height
        Dim area As Rectangle = SystemInformation.WorkingArea  'получим размер раб. области экрана
        If p.X + Me.Width > area.Width Then p.X = area.Width - Me.Width         'если непомещается справа восстанавливаем
        If p.Y + Me.Height > area.Height Then p.Y = area.Height - Me.Height     'если непомещается снизу восстанавливаем
        Me.Location = p 'устанавливаем форму в расчитанное место

        p.X += 100
        p.Y += 100
        System.Windows.Forms.Cursor.Position = p

        НачальнаяДата.ShowToday = False      'запрещаем отображение сегодняшней даты на календарях
        НачальнаяДата.ShowTodayCircle = False
        КонечнаяДата.ShowToday = False
        КонечнаяДата.ShowTodayCircle = False
    End Sub
    '----------------------------------------------------------------------------
    'Обработчик нажатия кнопки закрытия окна
    Private Sub Выход_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles Выход.Click
        Close()
    End Sub
    'Обработчики событий изменения даты календарей (переносим дату в поля родительской формы)
    Private Sub КонечнаяДата_DateChanged(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles КонечнаяДата.DateChanged

        ' The date is turned into text in the current culture; the Load handler converts it back
        ' the same way.
        Parent_КонечнаяДата.Text = КонечнаяДата.SelectionStart
        ' Keeps start not after end. SetDate raises DateChanged on the start calendar, which also
        ' writes its parent field. There the comparison is already false, so the chain stops after
        ' one step.
        If НачальнаяДата.SelectionStart > КонечнаяДата.SelectionStart Then НачальнаяДата.SetDate(КонечнаяДата.SelectionStart)
    End Sub
    Private Sub НачальнаяДата_DateChanged(ByVal sender As Object, _
                ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles НачальнаяДата.DateChanged

        Parent_НачальнаяДата.Text = НачальнаяДата.SelectionStart
        ' Mirror of the end-calendar rule: a later start pulls the end calendar along with it.
        If НачальнаяДата.SelectionStart > КонечнаяДата.SelectionStart Then КонечнаяДата.SetDate(НачальнаяДата.SelectionStart)
    End Sub
    '----------------------------------------------------------------------------
    'проверка на кнопки опций
    'на текущий день
    Private Sub день_CheckedChanged(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) Handles день.CheckedChanged
        ' Date part only, so the calendars get midnight values.
        Dim dt As Date = Now.Date
        If день.Checked Then
            НачальнаяДата.SetDate(dt)
            КонечнаяДата.SetDate(dt)
        End If
    End Sub
    'на текущую неделю
    Private Sub неделя_CheckedChanged(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) Handles неделя.CheckedChanged
        Dim dt As Date = Now.Date
        If неделя.Checked Then
            ' Weeks start on Monday. DayOfWeek counts Sunday as 0, so adding 6 and taking Mod 7
            ' gives the days since Monday. Example: Sunday gives 6 days back, Wednesday gives 2.
            dt = dt.AddDays(-1 * ((dt.DayOfWeek + 6) Mod 7)) 'дата начала нед.
            НачальнаяДата.SetDate(dt)
            dt = dt.AddDays(6)                        'дата конца нед.
            КонечнаяДата.SetDate(dt)
        End If
    End Sub
    'на текущую декаду
    Private Sub декада_CheckedChanged(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) Handles декада.CheckedChanged
        Dim dt As Date = Now.Date
        If декада.Checked Then
            ' Snaps to the start of the current ten-day period: the 1st, 11th or 21st. Min caps
            ' the index at 2, so days 21 to 31 all fall in the third period. Example: day 31 gives
            ' (30 \ 10) = 3, capped to 2, so 30 - 20 = 10 days back, to the 21st.
            dt = dt.AddDays(-1 * (dt.Day - 1 - Math.Min((dt.Day - 1) \ 10, 2) * 10))    'дата начала дек.
            НачальнаяДата.SetDate(dt)
            ' The third period runs to the month's last day. Moving one month ahead and
            ' subtracting that day-of-month gives it. Example: Feb 21 becomes Mar 21, and 21 days
            ' back is Feb 28 or 29.
            If dt.Day = 21 Then                            'дата конца дек.
                dt = dt.AddMonths(1)
                dt = dt.AddDays(-1 * dt.Day)
            Else
                dt = dt.AddDays(9)
            End If
            КонечнаяДата.SetDate(dt)
        End If
    End Sub
    'на текущий месяц
    Private Sub месяц_CheckedChanged(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) Handles месяц.CheckedChanged
        Dim dt As Date = Now.Date
        If месяц.Checked Then
            ' The end is today, not the month's last day; the quarter and year options do the
            ' same.
            dt = dt.AddDays(-1 * (dt.Day - 1))   'дата начала месяца
            НачальнаяДата.SetDate(dt)
            КонечнаяДата.SetDate(Now.Date)
        End If
    End Sub
    'на текущий квартал
    Private Sub квартал_CheckedChanged(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) Handles квартал.CheckedChanged
        Dim dt As Date = Now.Date
        If квартал.Checked Then
            ' Moves back to the quarter's first month. Example: May gives (5 - 1) Mod 3 = 1 month
            ' back, to April. AddMonths may clamp the day (May 31 becomes April 30), so the next
            ' line resets it to day 1.
            dt = dt.AddMonths(-1 * ((dt.Month - 1) Mod 3)) 'месяц начала квартала
            dt = dt.AddDays(-1 * (dt.Day - 1))           'исправляем начало квартала на начало месяца
            НачальнаяДата.SetDate(dt)
            КонечнаяДата.SetDate(Now.Date)
        End If
    End Sub
    'на текущий год
    Private Sub год_CheckedChanged(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles год.CheckedChanged
        Dim dt As Date = Now.Date
        If год.Checked Then
            НачальнаяДата.SetDate(dt.AddDays(-1 * (dt.DayOfYear - 1)))
            КонечнаяДата.SetDate(dt)
        End If
    End Sub
    '--------------------------------------------------------------------------
    'проверка на выпадающие списки
    'Список дней
    Private Sub дни_BeforeOpen(ByVal sender As Object, _
                            ByVal e As System.ComponentModel.CancelEventArgs) Handles дни.BeforeOpen
        ' Filled once, on first opening; the dates stay as computed then for the life of the
        ' dialog.
        If дни.ListCount = 0 Then
            Dim dt As Date = Now
            dt = dt.Date  'удаляем время
            With дни
                .ColumnHeaders = False
                .AutoSize = True
                .DropdownPosition = DropdownPositionEnum.Popup
                Dim i As Integer
                ' Entries run from yesterday back ten days; today is covered by the день option.
                For i = 1 To 10 'заносим 10 дней с шагом в 1 день
                    dt = dt.AddDays(-1)
                    .AddItem(dt.ToShortDateString)
                Next i
            End With
        End If
    End Sub
    Private Sub дни_TextChanged(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles дни.TextChanged
        НачальнаяДата.SetDate(дни.Text)
        КонечнаяДата.SetDate(дни.Text)
    End Sub
    'Список недель
    Private Sub недели_BeforeOpen(ByVal sender As Object, _
                            ByVal e As System.ComponentModel.CancelEventArgs) Handles недели.BeforeOpen
        With недели
            If недели.ListCount = 0 Then
                .ColumnHeaders = False
                ' Each row holds a label, a start date and an end date, split on the ";"
                ' separator. The TextChanged handler reads columns 1 and 2.
                .AddItemCols = 3
                .AutoSize = False
                .DropdownPosition = DropdownPositionEnum.Popup
                .Splits(0).DisplayColumns(0).Width = 60
                .Splits(0).DisplayColumns(1).Width = 50
                .Splits(0).DisplayColumns(2).Width = 50
                .DropDownWidth = 165

                Dim dt As Date = Now.Date          'текущая дата

                dt = dt.AddDays(-1 * ((dt.DayOfWeek + 6) Mod 7)) 'исправляем начало недели
                Dim i As Integer
                ' Ten full weeks before the current one, newest first.
                For i = 1 To 10 'заносим 10 недель с шагом в 1 неделю
                    dt = dt.AddDays(-7)
                    .AddItem(i.ToString & " неделя;" & dt.ToShortDateString & ";" & dt.AddDays(6).ToShortDateString)
                Next i
            End If
        End With
    End Sub
    ''' <summary>
    ''' Sets both calendars from the selected row's start and end columns. Each SetDate also writes
    ''' the parent fields.
    ''' </summary>
    Private Sub недели_TextChanged(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles недели.TextChanged
        НачальнаяДата.SetDate(недели.Columns(1).Value)
        КонечнаяДата.SetDate(недели.Columns(2).Value)
    End Sub
    'Список декад
    Private Sub декады_BeforeOpen(ByVal sender As Object, _
                            ByVal e As System.ComponentModel.CancelEventArgs) Handles декады.BeforeOpen
        With декады
            If декады.ListCount = 0 Then
                .ColumnHeaders = False
                .AddItemCols = 3
                .AutoSize = False
                .DropdownPosition = DropdownPositionEnum.Popup
                .Splits(0).DisplayColumns(0).Width = 60
                .Splits(0).DisplayColumns(1).Width = 50
                .Splits(0).DisplayColumns(2).Width = 50
                .DropDownWidth = 165

                Dim dt As Date = Now.Date          'текущая дата

                dt = dt.AddDays(-1 * (dt.Day - 1 - Math.Min((dt.Day - 1) \ 10, 2) * 10)) 'исправляем начало декады
                Dim now1 As Date
                Dim i As Integer
                For i = 1 To 10  'заносим 10 декад с шагом в 1 декаду
                    dt = dt.AddDays(-1)
                    ' Stepping back one day lands in the previous period, which is then snapped to
                    ' its start. Example: from the 1st, the day before is the last day of the
                    ' prior month, which snaps to that month's 21st.
                    dt = dt.AddDays(-1 * (dt.Day - 1 - Math.Min((dt.Day - 1) \ 10, 2) * 10))
                    If dt.Day = 21 Then                            'дата конца декады
                        now1 = dt.AddMonths(1)
                        now1 = now1.AddDays(-1 * now1.Day)
                    Else
                        now1 = dt.AddDays(9)
                    End If

                    .AddItem(i.ToString & " декада;" & dt.ToShortDateString & ";" & now1.ToShortDateString)
                Next i
            End If
        End With
    End Sub
    Private Sub декады_TextChanged(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles декады.TextChanged
        НачальнаяДата.SetDate(декады.Columns(1).Value)
        КонечнаяДата.SetDate(декады.Columns(2).Value)
    End Sub
    'Список месяцев
    Private Sub месяцы_BeforeOpen(ByVal sender As Object, _
                            ByVal e As System.ComponentModel.CancelEventArgs) Handles месяцы.BeforeOpen
        With месяцы
            If месяцы.ListCount = 0 Then
                .ColumnHeaders = False
                .AddItemCols = 3
                .AutoSize = False
                .DropdownPosition = DropdownPositionEnum.Popup
                .Splits(0).DisplayColumns(0).Width = 90
                .Splits(0).DisplayColumns(1).Width = 50
                .Splits(0).DisplayColumns(2).Width = 50
                .DropDownWidth = 195
                ' Matches the 12 entries so the whole list shows without scrolling; 8 and 4 in the
                ' lists below do the same.
                .MaxDropDownItems = 12

                Dim dt As Date = Now.Date          'текущая дата

                dt = dt.AddDays(-1 * (dt.Day - 1)) 'исправляем начало месяца
                Dim now1 As Date
                Dim i As Integer
                For i = 1 To 12  'заносим 12 месяцев с шагом в 1 месяц
                    dt = dt.AddMonths(-1)
                    now1 = dt.AddMonths(1)                            'дата конца месяца
                    ' The first of the next month minus one day is the last day of this month,
                    ' whatever its length.
                    now1 = now1.AddDays(-1 * now1.Day)

                    .AddItem(Format(dt, "MMMM - yyyy") & ";" & dt.ToShortDateString & ";" & now1.ToShortDateString)
                Next i
            End If
        End With
    End Sub
    Private Sub месяцы_TextChanged(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles месяцы.TextChanged
        НачальнаяДата.SetDate(месяцы.Columns(1).Value)
        КонечнаяДата.SetDate(месяцы.Columns(2).Value)
    End Sub
    'Список кварталов
    Private Sub кварталы_BeforeOpen(ByVal sender As Object, _
                            ByVal e As System.ComponentModel.CancelEventArgs) Handles кварталы.BeforeOpen
        With кварталы
            If кварталы.ListCount = 0 Then
                .ColumnHeaders = False
                .AddItemCols = 3
                .AutoSize = False
                .DropdownPosition = DropdownPositionEnum.Popup
                .Splits(0).DisplayColumns(0).Width = 100
                .Splits(0).DisplayColumns(1).Width = 50
                .Splits(0).DisplayColumns(2).Width = 50
                .DropDownWidth = 205
                .MaxDropDownItems = 8

                Dim dt As Date = Now.Date          'текущая дата

                dt = dt.AddMonths(-1 * ((dt.Month - 1) Mod 3)) 'определяем квартал
                dt = dt.AddDays(-1 * (dt.Day - 1)) 'исправляем начало месяца

                Dim now1 As Date 'конец квартала
                Dim i As Integer
                For i = 1 To 8  'заносим 8 кварталов с шагом в 1 квартал
                    dt = dt.AddMonths(-3)
                    now1 = dt.AddMonths(3)                            'дата конца квартала
                    now1 = now1.AddDays(-1 * now1.Day)

                    ' The end month here is always 3, 6, 9 or 12, so dividing by 3 gives the
                    ' quarter number 1 to 4 with no fraction.
                    .AddItem(now1.Month / 3 & " квартал - " & dt.Year.ToString & ";" & dt.ToShortDateString & ";" & now1.ToShortDateString)
                Next i
            End If
        End With
    End Sub
    Private Sub кварталы_TextChanged(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles кварталы.TextChanged
        НачальнаяДата.SetDate(кварталы.Columns(1).Value)
        КонечнаяДата.SetDate(кварталы.Columns(2).Value)
    End Sub
    'Список годов
    Private Sub годы_BeforeOpen(ByVal sender As Object, _
                            ByVal e As System.ComponentModel.CancelEventArgs) Handles годы.BeforeOpen
        With годы
            If годы.ListCount = 0 Then
                .ColumnHeaders = False
                .AddItemCols = 3
                .AutoSize = False
                .DropdownPosition = DropdownPositionEnum.Popup
                .Splits(0).DisplayColumns(0).Width = 40
                .Splits(0).DisplayColumns(1).Width = 50
                .Splits(0).DisplayColumns(2).Width = 50
                .DropDownWidth = 145
                .MaxDropDownItems = 4

                Dim dt As Date = Now.Date          'текущая дата

                dt = dt.AddDays(-1 * (dt.DayOfYear - 1)) 'исправляем начало года

                Dim now1 As Date 'конец года
                Dim i As Integer
                For i = 1 To 4  'заносим 4 года с шагом в 1 год
                    dt = dt.AddYears(-1)
                    now1 = dt.AddYears(1)                 'дата конца года
                    ' One year ahead is January 1 of the next year; subtracting its day (1) gives
                    ' December 31.
                    now1 = now1.AddDays(-1 * now1.Day)
                    .AddItem(dt.Year.ToString & ";" & dt.ToShortDateString & ";" & now1.ToShortDateString)
                Next i
            End If
        End With
    End Sub
    Private Sub годы_TextChanged(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles годы.TextChanged
        НачальнаяДата.SetDate(годы.Columns(1).Value)
        КонечнаяДата.SetDate(годы.Columns(2).Value)
    End Sub

    Private Sub Интервалы_дат_Paint(ByVal sender As Object, _
                    ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Главный.Градиент_в_форме(Me, e)
    End Sub
End Class
