' Edits a working filter that is stored on the server under a session number (spid), for the form
' named in myfilter. The left tree lists the form's analytics from Дерево_по_фильтру, with the
' current filter's criteria rebuilt at row 0 from Дерево_по_текущему_фильтру. Choosing a tree row
' shows one editor group for that row's field kind. Each user edit goes through Запись_Аналитики,
' which deletes and re-adds that analytics' criteria and rebuilds the subtree. Saved filters are
' restored, saved or overwritten through stored procedures. Аналитика and Не_обновлять are shared
' across the handlers, and Load must build the list, the tree and the subtree before the saved
' filter is chosen.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class Работа_с_фильтром
    ''' <summary>
    ''' Captions of the two built-in entries of the saved-filter list. SetupCodFilter maps both of
    ''' them to code 0. Сохраненные_фильтры_Requery restores each with its own stored procedure
    ''' rather than the one for named filters.
    ''' </summary>
    Const LastFilter = "последний"
    Const DefaultFilter = "по умолчанию"

    ''' <summary>
    ''' Settings that Load reads. Наименование_формы keys every query for saved filters and for the
    ''' analytics tree. A nonzero spid makes the form reuse that working filter instead of deriving
    ''' a new one and clearing it.
    ''' </summary>
    Public Structure struct_filter
        Public Наименование_формы As String
        Public Сохраненный_фильтр As String
        Public spid As Integer
    End Structure

    ''' <summary>
    ''' A nonzero value present at Load preselects that saved filter. FormClosing overwrites it with
    ''' the code of the saved filter selected at that moment, or with 0.
    ''' </summary>
    Public myfilter As struct_filter
    Public CodFilter As Integer
    ''' <summary>
    ''' Passed unchanged to the saved-filter management dialog.
    ''' </summary>
    Public ShowOptionDefaultFilter As Boolean

    ''' <summary>
    ''' Load replaces it with the shared Главный.cnn, and every command in the class runs on that
    ''' shared connection.
    ''' </summary>
    Private cnn As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Several loaders share this field. Init_Сохраненные_фильтры keeps its query in a local,
    ''' because the TextChanged reload it triggers overwrites this field.
    ''' </summary>
    Private strSQL As String
    ''' <summary>
    ''' Session number of the working filter this form edits. Every criterion read, added or deleted
    ''' is keyed by it.
    ''' </summary>
    Private spid As Integer
    ''' <summary>
    ''' Always one below spid. This is the working filter of the nested "По партиям товара" form
    ''' opened by Фильтр_Click. It is cleared before a Список or Текст list is loaded and again when
    ''' this form is disposed.
    ''' </summary>
    Private spid_for_2_filter As Integer
    Private ret As Integer
    ''' <summary>
    ''' Counts the root rows placed by Add_to_Дерево. It is reset at the start of Load_Дерево.
    ''' </summary>
    Private cnt_root As Integer

    Private Sub Работа_с_фильтром_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Clears the nested working filter. On failure the user is asked what to do: a retry
        ' answer resumes at the failing statement, and any other answer leaves the handler.
        On Error GoTo err_
        ФильтрУдаление(spid_for_2_filter)
        Exit Sub
err_:
        If Вопрос_при_ошибке() = vbRetry Then Resume
    End Sub

    Private Sub Работа_с_фильтром_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Runs before the form goes away, so the caller can read CodFilter once the form is
        ' closed.
        SetupCodFilter()
    End Sub

    Private Sub SetupCodFilter()
        ' Starts at 0. A lookup that throws, or that finds no row, leaves it at 0, because the
        ' Catch below is empty.
        CodFilter = 0
        Dim cur_filter_name As String = Сохраненные_фильтры.Text
        If cur_filter_name = LastFilter OrElse cur_filter_name = DefaultFilter Then
            CodFilter = 0
        Else
            Try
                ' Parameterized lookup of the selected name among this form's saved filters. A
                ' null form name is sent as an empty string, and only the first row is read.
                Using cmd As SqlCommand = Главный.cnn.CreateCommand
                    cmd.CommandText = "SELECT [Код фильтра в форме] FROM Фильтр_в_формах WHERE [Наименование фильтра]=@Наименование_фильтра AND [Наименование формы]=@Наименование_формы"
                    cmd.Parameters.AddWithValue("@Наименование_фильтра", Сохраненные_фильтры.Text)
                    cmd.Parameters.AddWithValue("@Наименование_формы", If(myfilter.Наименование_формы, String.Empty))
                    Using rdr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                        If rdr.Read Then
                            CodFilter = CInt(rdr("Код фильтра в форме"))
                        End If
                    End Using
                End Using
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' KeyPreview is on, so Delete pressed in any child control reaches this handler. In a text
    ''' box, the date editors included, it only edits the text.
    ''' </summary>
    Private Sub Работа_с_фильтром_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Delete
                If Not TypeOf Me.ActiveControl Is TextBoxBase Then
                    Delete_filter()
                End If
        End Select
    End Sub

    Private Sub Работа_с_фильтром_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo err_

        Me.Text = "Фильтр '" & myfilter.Наименование_формы & "'"
        cnn = Главный.cnn

        ' Without a caller-supplied spid, one is derived from the window handle and any criteria
        ' left under it are deleted, so the form starts empty. A supplied spid keeps its criteria,
        ' which is how Фильтр_Click hands its nested slot to a child instance.
        If myfilter.spid = 0 Then
            spid = Form_spid(Me.Handle.ToInt32)
            ФильтрУдаление(spid)
        Else
            spid = myfilter.spid
        End If
        ' Fixes the nested slot described at spid_for_2_filter. A child instance in turn uses its
        ' own spid minus one.
        spid_for_2_filter = spid - 1
        Аналитика = "Первая прорисовка дерева"
        Вид_аналитики = String.Empty
        ФильтрСоздатьЕслиНеСуществует()

        Не_обновлять = True

        ' Не_обновлять is True at this point, so selecting the default entry does not raise a
        ' restore through Сохраненные_фильтры_TextChanged.
        Init_Сохраненные_фильтры()
        Установить_Сохраненные_фильтры(DefaultFilter)

        Init_Знак()

        ' The tree is built in this order: set up the columns, load the catalogue with all nodes
        ' collapsed, then add the current-filter subtree at row 0. The sentinel in Аналитика makes
        ' Select_Аналитика skip highlighting during this first pass.
        Init_Дерево()
        Load_Дерево()

        Requery_Дерево()
        Аналитика = String.Empty
        Спрятать_все_поля()

        Не_обновлять = False

        ' Runs after Не_обновлять is cleared. Selecting the saved filter named by CodFilter
        ' therefore raises TextChanged, and that filter is restored into the working filter.
        SelectSavedFilter()

        Exit Sub
err_:
        If Вопрос_при_ошибке() = vbRetry Then Resume
    End Sub

    ''' <summary>
    ''' Asks the server to create the working filter for spid if it does not exist yet. Errors
    ''' propagate to the On Error handler in Load.
    ''' </summary>
    Private Sub ФильтрСоздатьЕслиНеСуществует()
        Using cmd As SqlCommand = Главный.cnn.CreateCommand
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "Фильтр_создать_если_не_существует"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub SelectSavedFilter()
        ' A CodFilter of 0 means no preselection, so the default entry chosen in Load stays
        ' selected.
        If CodFilter = 0 Then Return
        On Error GoTo err_
        Dim f_name As String = String.Empty
        Using cmd As SqlCommand = Главный.cnn.CreateCommand
            ' CodFilter is an Integer, so formatting it into the text adds only digits.
            cmd.CommandText = String.Format("SELECT [Наименование фильтра] FROM Фильтр_в_формах WHERE [Код фильтра в форме]={0}", CodFilter)
            Using rdr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If rdr.Read Then
                    f_name = CStr(rdr("Наименование фильтра"))
                End If
                rdr.Close()
            End Using
        End Using
        ' A missing row or an empty name keeps the default selection.
        If Not String.IsNullOrEmpty(f_name) Then
            Установить_Сохраненные_фильтры(f_name)
        End If
        Exit Sub
err_:
        If Вопрос_при_ошибке() = vbRetry Then Resume
    End Sub

    Sub Init_Сохраненные_фильтры()
        ' A local: clearing the list raises TextChanged, whose reload sets the shared strSQL.
        Dim sql As String = "exec RS_Список_сохраненных_фильтров '" & Replace(myfilter.Наименование_формы, "'", "''") & "'"
        ' Refills the combo from RS_Список_сохраненных_фильтров. FindSavedFilterName later scans
        ' the bound DataTable by its columns "Код фильтра в форме" and "Наименование".
        With Сохраненные_фильтры
            .ClearItems()
            Заполнить_DataSource(.DataSource, sql)
            .ColumnHeaders = False
            .ColumnFooters = False
            .ExtendRightColumn = True
            .LimitToList = True
            ' The selected style copies the normal style, so the chosen row is not drawn
            ' highlighted.
            .SelectedStyle.BackColor = .Style.BackColor
            .SelectedStyle.ForeColor = .Style.ForeColor
        End With
    End Sub

    ''' <summary>
    ''' Selects the first entry that FindString matches; an unmatched name leaves the selection
    ''' unchanged. If Не_обновлять is False and the text actually changes, TextChanged restores the
    ''' chosen filter into the working filter.
    ''' </summary>
    Sub Установить_Сохраненные_фильтры(ByVal s As String)
        With Сохраненные_фильтры
            Dim i As Integer = .FindString(s)
            If i >= 0 Then
                .SelectedIndex = i
            End If
        End With
    End Sub

    ''' <summary>
    ''' Items are "code;text" pairs split on ';'. Column 0 holds the sign code and has zero width;
    ''' column 1 holds the caption. Запись_Аналитики stores the code, and Установить_Знак finds
    ''' entries by it.
    ''' </summary>
    Sub Init_Знак()
        With Знак
            .ColumnHeaders = False
            .ColumnFooters = False
            .AddItemCols = 2
            .Col = 0
            .ColumnWidth = 0
            .Columns.Item(0).Caption = "Знак"
            .Columns.Item(1).Caption = "Текст"
            .DisplayMember = "Текст"
            .ValueMember = "Текст"
            .DropdownPosition = CType(3, C1.Win.C1List.DropdownPositionEnum)
            .AddItemSeparator = CChar(";")
            .ExtendRightColumn = True
            .ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
            .LimitToList = True
            .AutoCompletion = True
            .SuperBack = True
            .SelectedStyle.BackColor = .Style.BackColor
            .SelectedStyle.ForeColor = .Style.ForeColor
        End With
    End Sub

    ''' <summary>
    ''' Puts the connection and spid into Главный before the designer code runs. With editExisting,
    ''' the saved-filter list, its management button, Запись_фильтра and Удалить are hidden, which
    ''' leaves only the criterion editors.
    ''' </summary>
    Sub New(ByVal f As Form, ByVal cn As SqlConnection, ByVal sp As Integer, ByVal editExisting As Boolean)
        Главный.cnn = cn
        Главный.spid = sp
        CodFilter = 0
        ' Этот вызов является обязательным для конструктора форм Windows.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        If editExisting Then
            Сохраненные_фильтры.Visible = False
            Работа_с_сохраненными_фильтрами.Visible = False
            Запись_фильтра.Visible = False
            Удалить.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Same as the four-argument constructor, with every saved-filter control left visible.
    ''' </summary>
    Sub New(ByVal f As Form, ByVal cn As SqlConnection, ByVal sp As Integer)
        Главный.cnn = cn
        Главный.spid = sp
        CodFilter = 0
        ' Этот вызов является обязательным для конструктора форм Windows.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Leaves Главный untouched, so it relies on a connection and spid set earlier. Фильтр_Click
    ''' builds the nested form through this constructor.
    ''' </summary>
    Sub New(ByVal f As Form)
        ' Этот вызов является обязательным для конструктора форм Windows.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sets up eight columns. Column 0 shows the name and carries the tree. Columns 1 to 7 are
    ''' hidden and hold type, analytics kind, analytics, field kind, analytics code, sign and code,
    ''' indexed by the Дерево_ constants.
    ''' </summary>
    Sub Init_Дерево()
        Dim Сетка As C1.Win.C1FlexGrid.C1FlexGrid = Me.Дерево

        With Сетка
            .Redraw = False
            .Rows.Count = 0
            .Cols.Count = 8
            .Cols.Fixed = 0
            .Rows.Fixed = 0

            .Cols.Item(1).Visible = False
            .Cols.Item(2).Visible = False
            .Cols.Item(3).Visible = False
            .Cols.Item(4).Visible = False
            .Cols.Item(5).Visible = False
            .Cols.Item(6).Visible = False
            .Cols.Item(7).Visible = False

            .ExtendLastCol = True
            .AllowEditing = False
            .FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.Inset

            .Tree.Column = Дерево_Наименование
            .Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.CompleteLeaf
            .Tree.LineColor = System.Drawing.Color.Black
            .BorderStyle = CType(4, C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum)

            .Styles.Normal.BackColor = Color.WhiteSmoke
            .Styles.Normal.ForeColor = Color.Black
            .Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
            .Styles.Normal.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
            .Styles.Focus.BackColor = .Styles.Normal.BackColor
            .Styles.Focus.ForeColor = .Styles.Normal.ForeColor
            .Styles.Focus.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
            .Styles.EmptyArea.BackColor = .Styles.Normal.BackColor
            .Styles.EmptyArea.Border.Color = .Styles.Normal.BackColor
            .Styles.Highlight.Clear()
            .Styles.Highlight.BackColor = .Styles.Normal.BackColor
            .Styles.Highlight.ForeColor = .Styles.Normal.ForeColor
            .Styles.Highlight.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.None
            ' My_Select uses the same white-on-green colours that Дерево_AfterRowColChange gives
            ' the focus. Select_Аналитика and Requery_Дерево apply it to the rows of the chosen
            ' analytics.
            Dim style_ As C1.Win.C1FlexGrid.CellStyle = .Styles.Add("My_Select", .Styles.Normal)
            style_.BackColor = Color.FromArgb(35, 110, 100)
            style_.ForeColor = Color.White

            .Redraw = True
        End With
    End Sub

    ''' <summary>
    ''' Loads the form's analytics catalogue from Дерево_по_фильтру. The Тип of each row decides
    ''' where Add_to_Дерево puts it. A row whose parent is not found is skipped, and its hidden
    ''' columns are not filled.
    ''' </summary>
    Sub Load_Дерево()
        cnt_root = 0
        On Error GoTo err_
        Dim rdr As SqlDataReader
        ' Doubling single quotes keeps the form name a single SQL string literal.
        strSQL = "Дерево_по_фильтру '" & Replace(myfilter.Наименование_формы, "'", "''") & "'"
        rdr = Заполнить_Reader(strSQL)
        Dim i As Integer
        Dim s As Integer
        With Дерево
            ' Redraw stays False while loading, which also stops Дерево_AfterRowColChange and
            ' Дерево_BeforeCollapse from acting on the rows being added.
            .Redraw = False
            With rdr
                Do While .Read
                    s = Add_to_Дерево(CStr(rdr("Тип")), CStr(rdr("Родитель")), CStr(rdr("Наименование")))
                    If s >= 0 Then
                        Дерево(s, Дерево_Тип) = rdr("Тип")
                        Дерево(s, Дерево_Вид_аналитики) = rdr("Вид аналитики")
                        Дерево(s, Дерево_Аналитика) = rdr("Аналитика")
                        Дерево(s, Дерево_Вид_поля) = rdr("Вид поля")
                        Дерево(s, Дерево_Код_аналитики) = rdr("Код аналитики")
                    End If
                Loop
                .Close()
            End With
            ' Collapses every node. Because Redraw is False, BeforeCollapse leaves the images set
            ' by Add_to_Дерево in place.
            For i = 0 To .Rows.Count - 1
                .Rows.Item(i).Node.Collapsed = True
            Next
            .Redraw = True
        End With
        Exit Sub
err_:
        If Вопрос_при_ошибке() = vbRetry Then Resume
    End Sub

    ''' <summary>
    ''' Indexes of the hidden Дерево columns used throughout the class. Выделить_все_Height is the
    ''' height of the two selection buttons under the list.
    ''' </summary>
    Const Дерево_Наименование As Integer = 0
    Const Дерево_Тип As Integer = 1
    Const Дерево_Вид_аналитики As Integer = 2
    Const Дерево_Аналитика As Integer = 3
    Const Дерево_Вид_поля As Integer = 4
    Const Дерево_Код_аналитики As Integer = 5
    Const Дерево_Знак As Integer = 6
    Const Дерево_Код As Integer = 7
    Const Выделить_все_Height As Integer = 10

    ''' <summary>
    ''' Places one row by its type and returns its index, or -1. cur_fltr is inserted at row 0 and
    ''' root rows are appended at level 0. anlt, fltr and elmt rows become the last child of the
    ''' first row whose column 0 matches Родитель. When several rows share the parent's name, the
    ''' child is attached to the first one. An unknown type or a missing parent gives -1, and the
    ''' callers then skip that row's hidden columns.
    ''' </summary>
    Function Add_to_Дерево(ByVal Тип As String, ByVal Родитель As String, ByVal Наименование As String) As Integer
        Dim ret As Integer = -1
        With Дерево
            Select Case Тип
                Case "cur_fltr"
                    ' Inserting at index 0 keeps the current-filter subtree at the top.
                    ' Requery_Дерево and Init_Список both rely on that position.
                    .AddItem(Наименование, 0)
                    ret = 0
                    With .Rows.Item(ret)
                        .IsNode = True
                        With .Node
                            .Level = 0
                            .Image = My.Resources.Дерево_16_red_open
                        End With
                    End With
                Case "root"
                    .AddItem(Наименование)
                    ret = .Rows.Count - 1
                    With .Rows.Item(ret)
                        .IsNode = True
                        With .Node
                            .Level = 0
                            .Image = My.Resources.Дерево_16_yel_close
                        End With
                    End With
                    cnt_root += 1
                Case "anlt"
                    ' FindRow arguments, in order: the text, start row 0, column 0, not
                    ' case-sensitive, full match, wrap around.
                    ret = .FindRow(Родитель, 0, 0, False, True, True)
                    If ret < 0 Then Return ret
                    With .Rows.Item(ret).Node
                        Dim nd = .AddNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild, Наименование)
                        ret = nd.Row.Index
                        nd.Image = My.Resources.Дерево_16_yel_close
                    End With
                Case "fltr"
                    ret = .FindRow(Родитель, 0, 0, False, True, True)
                    If ret < 0 Then Return ret
                    With .Rows.Item(ret).Node
                        Dim nd = .AddNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild, Наименование)
                        ret = nd.Row.Index
                        nd.Image = My.Resources.Дерево_16_red_open
                    End With
                Case "elmt"
                    ret = .FindRow(Родитель, 0, 0, False, True, True)
                    If ret >= 0 Then
                        With .Rows.Item(ret).Node
                            Dim nd = .AddNode(C1.Win.C1FlexGrid.NodeTypeEnum.LastChild, Наименование)
                            ret = nd.Row.Index
                            nd.Image = My.Resources.Фильтр_16_cyan
                        End With
                    End If
            End Select
        End With
        Return ret
    End Function

    Private Sub Работа_с_фильтром_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

    End Sub

    ''' <summary>
    ''' Lays out the form with the saved-filter row on top, the tree in the left half and the
    ''' editors in the right half. Buttons are chained right to left from Выход: Удалить, then
    ''' Запись_фильтра, then Фильтр. Editor groups for different field kinds share one top, because
    ''' Спрятать_все_поля and Set_Список_RowSource show only one group at a time.
    ''' </summary>
    Private Sub Обновить_Положение_Контролов()
        With Надпись_Сохраненные_фильтры
            .Top = 4
            .Left = 0
        End With

        With Сохраненные_фильтры
            .Top = 2
            .Left = Надпись_Сохраненные_фильтры.Left + Надпись_Сохраненные_фильтры.Width
            .Width = ClientSize.Width / 2 - 1 - .Left
        End With


        With Работа_с_сохраненными_фильтрами
            .Top = Сохраненные_фильтры.Top
            .Left = Сохраненные_фильтры.Left + Сохраненные_фильтры.Width + 2
        End With

        With Выход
            .Top = 2
            .Left = ClientSize.Width - .Width
        End With

        With Удалить
            .Top = Выход.Top
            .Left = Выход.Left - .Width
        End With

        With Запись_фильтра
            .Top = Удалить.Top
            .Left = Удалить.Left - .Width
        End With

        With Фильтр
            .Top = Запись_фильтра.Top
            .Left = Запись_фильтра.Left - .Width
        End With

        With Дерево
            .Top = Сохраненные_фильтры.Top + Сохраненные_фильтры.Height + 1
            .Left = 0
            ' The Double result is rounded on assignment to Integer using VB rounding. A client
            ' width of 801 gives 801/2 - 1 = 399.5, stored as 400. A width of 803 gives 400.5,
            ' also stored as 400.
            .Width = ClientSize.Width / 2 - 1
            .Height = ClientSize.Height - .Top
        End With

        With Знак
            .Top = Выход.Top + Выход.Height + 2
            .Left = Дерево.Left + Дерево.Width + 2
            .Width = Фильтр.Left - .Left - 2
        End With

        With Список
            .Top = Знак.Top + Знак.Height + 2
            ' Leaves Выделить_все_Height free under the list for Выделить_все and Снять_выделение.
            .Height = ClientSize.Height - .Top - Выделить_все_Height
            .Left = Знак.Left
            .Width = Выход.Left + Выход.Width - .Left
        End With

        With Выделить_все
            .Height = Выделить_все_Height
            .Top = Список.Top + Список.Height
            .Width = Список.Width / 2
            .Left = Список.Left
        End With

        With Снять_выделение
            .Height = Выделить_все_Height
            .Top = Выделить_все.Top
            .Width = Выделить_все.Width
            .Left = Выделить_все.Left + Выделить_все.Width
        End With

        With Надпись_Введите_значение
            .Top = Знак.Top + Знак.Height + 20
            .Left = Знак.Left
            .Width = Список.Width
        End With

        With Значение
            .Top = Надпись_Введите_значение.Top + Надпись_Введите_значение.Height + 2
            .Left = Знак.Left
            .Width = Список.Width
        End With

        With Надпись_Значение_с
            .Left = Знак.Left
            .Top = Значение.Top
        End With

        With Значение1
            .Left = Надпись_Значение_с.Left + Надпись_Значение_с.Width
            .Top = Значение.Top
        End With

        With Надпись_по
            .Left = Значение1.Left + Значение1.Width
            .Top = Значение.Top
        End With

        With Значение2
            .Left = Надпись_по.Left + Надпись_по.Width
            .Top = Значение.Top
        End With

        With Надпись_НачальнаяДата
            .Left = Знак.Left
            .Top = Значение.Top
        End With

        With НачальнаяДата
            .Left = Надпись_НачальнаяДата.Left + Надпись_НачальнаяДата.Width
            .Top = Значение.Top
        End With

        With Надпись_КонечнаяДата
            .Left = НачальнаяДата.Left + НачальнаяДата.Width
            .Top = Значение.Top
        End With

        With КонечнаяДата
            .Left = Надпись_КонечнаяДата.Left + Надпись_КонечнаяДата.Width
            .Top = Значение.Top
        End With

        With Работа_с_интервалами_дат
            .Left = КонечнаяДата.Left + КонечнаяДата.Width
            .Top = Значение.Top
        End With

        With Надпись_Время1
            .Left = Знак.Left
            .Top = Значение.Top
        End With

        With Время1
            .Left = Надпись_Время1.Left + Надпись_Время1.Width
            .Top = Значение.Top
        End With

        With Надпись_Время2
            .Left = Время1.Left + Время1.Width
            .Top = Значение.Top
        End With

        With Время2
            .Left = Надпись_Время2.Left + Надпись_Время2.Width
            .Top = Значение.Top
        End With

        With Да_нет
            ' With the tree at Left 0, this is (Выход.Left + tree width)/2 minus half the group's
            ' width. For example, Выход.Left 700, tree width 400 and group width 100 give 550 - 50
            ' = 500.
            .Left = (Выход.Left - Дерево.Left + Дерево.Width) / 2 - (.Width / 2)
            .Top = Значение.Top
        End With
    End Sub

    ''' <summary>
    ''' Acts only while Redraw is True. Cursor moves made with the grid frozen, such as in
    ''' Select_Аналитика or during loading, therefore do not reload the editors.
    ''' </summary>
    Private Sub Дерево_AfterRowColChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles Дерево.AfterRowColChange
        Dim s As Integer
        With Дерево
            If .Redraw Then
                s = .Row
                If s >= 0 Then
                    Dim t As Object = .Item(s, Дерево_Тип)
                    ' Root rows and the current-filter row get no focus colour. Every other row is
                    ' shown in the My_Select colours.
                    If t = "root" OrElse t = "cur_fltr" Then
                        .Styles.Focus.BackColor = .Styles.Normal.BackColor
                        .Styles.Focus.ForeColor = .Styles.Normal.ForeColor
                    Else
                        .Styles.Focus.BackColor = Color.FromArgb(35, 110, 100)
                        .Styles.Focus.ForeColor = Color.White
                    End If
                    ' Errors from setting up the editors are shown in a message box, and the
                    ' caption update below still runs.
                    Try
                        Set_Список_RowSource()
                    Catch ex As Exception
                        MessageBox.Show(Me, String.Format("Ошибка" & vbNewLine & "{0}", ex.Message), String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                    Me.Text = Дерево.Item(s, Дерево_Наименование) + "-" + Дерево.Item(s, Дерево_Тип) + "-" + Дерево.Item(s, Дерево_Вид_аналитики).ToString + "-" + Дерево.Item(s, Дерево_Аналитика).ToString
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Swaps the folder image. Collapsed still holds the state before the toggle, so a collapsed
    ''' node that is about to open gets the open image. Nothing happens while Redraw is False.
    ''' </summary>
    Private Sub Дерево_BeforeCollapse(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles Дерево.BeforeCollapse
        With Дерево
            If .Redraw Then
                With .Rows.Item(e.Row).Node
                    Select Case CStr(.Row(Дерево_Тип))
                        Case "root", "anlt"
                            If .Collapsed Then
                                .Image = My.Resources.Дерево_16_yel_open
                            Else
                                .Image = My.Resources.Дерево_16_yel_close
                            End If
                        Case "cur_fltr", "fltr"
                            If .Collapsed Then
                                .Image = My.Resources.Дерево_16_red_open
                            Else
                                .Image = My.Resources.Дерево_16_red_close
                            End If
                    End Select
                End With
            End If
        End With
    End Sub

    ''' <summary>
    ''' Toggles the node only for rows of type root.
    ''' </summary>
    Private Sub Дерево_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Дерево.DoubleClick
        With Дерево
            With .Rows.Item(.Row)
                If .IsNode AndAlso Not (Дерево.Item(Дерево.Row, Дерево_Тип) <> "root") Then
                    With .Node
                        .Collapsed = Not .Collapsed
                    End With
                End If
            End With
        End With
    End Sub

    Private Sub Работа_с_фильтром_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Обновить_Положение_Контролов()
    End Sub

    ''' <summary>
    ''' Closing raises FormClosing, which runs SetupCodFilter.
    ''' </summary>
    Private Sub Выход_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Выход.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Аналитика names the analytics whose editor is shown; empty means none, and "Первая
    ''' прорисовка дерева" marks the first tree load. Не_обновлять is raised while code fills the
    ''' editors, so their change and validation handlers do not write half-set values through
    ''' Запись_Аналитики.
    ''' </summary>
    Dim Аналитика As String
    Dim Вид_аналитики As String
    Dim Не_обновлять As Boolean

    ''' <summary>
    ''' Shows the editor for the tree's current row. If the row has the analytics already shown,
    ''' only a Контекст editor is refocused. Otherwise all editors are hidden and the analytics, its
    ''' kind and its code are taken from the row. The stored criterion from
    ''' ФильтрАналитикаПолучитьЗначения(spid, code) then fills the editor for the field kind, and
    ''' the matching tree rows are highlighted.
    ''' </summary>
    Sub Set_Список_RowSource()
        Dim i As Integer
        Dim j As Long
        Dim Value As Главный.ФильтрАналитикаЗначения
        With Дерево
            i = .Row
            If Аналитика = .Item(i, Дерево_Аналитика) Then
                If .Item(i, Дерево_Вид_поля) = "Контекст" Then
                    Значение.Focus()
                    Return
                End If
            Else
                Спрятать_все_поля()
                Аналитика = CStr(.Item(i, Дерево_Аналитика))
                Вид_аналитики = CStr(.Item(i, Дерево_Вид_аналитики))
                j = CLng(.Item(i, Дерево_Код_аналитики))
                Select Case .Item(i, Дерево_Вид_поля)
                    ' An empty field kind, as on root rows and the current-filter row, shows no
                    ' editor.
                    Case Is = String.Empty
                    Case "Бит"
                        Да_нет.Visible = True
                        Value = ФильтрАналитикаПолучитьЗначения(spid, j)
                        Не_обновлять = True
                        ' The Бит analytics differ in how a missing or unexpected stored value is
                        ' shown and in the third button. Запись_Аналитики stores the caption of
                        ' the checked button, so relabelling Не_важно changes the value that gets
                        ' written.
                        Select Case Аналитика
                            ' Two-state analytics: a missing value or any value other than Да
                            ' shows Нет, and the third button is disabled.
                            Case "Удален", "Проект"
                                If Not (Value Is Nothing) Then
                                    Select Case Value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case Else
                                            Нет.Checked = True
                                    End Select
                                Else
                                    Нет.Checked = True
                                End If
                                Не_важно.Enabled = False
                                Не_важно.Text = "Не важно"
                            ' A stored value outside Да, Нет and Частично, or no value at all,
                            ' leaves all three buttons unchecked. Nothing is written until the
                            ' user picks one.
                            Case "Отгружен", "Оплачен"
                                If Not (Value Is Nothing) Then
                                    Select Case Value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case "Нет"
                                            Нет.Checked = True
                                        Case "Частично"
                                            Не_важно.Checked = True
                                        Case Else
                                            Да.Checked = False
                                            Нет.Checked = False
                                            Не_важно.Checked = False
                                    End Select
                                Else
                                    Да.Checked = False
                                    Нет.Checked = False
                                    Не_важно.Checked = False
                                End If
                                Не_важно.Enabled = True
                                Не_важно.Text = "Частично"
                            ' A missing value shows Нет, and any value other than Да or Нет shows
                            ' Не важно.
                            Case "Отложен"
                                If Not (Value Is Nothing) Then
                                    Select Case Value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case "Нет"
                                            Нет.Checked = True
                                        Case Else
                                            Не_важно.Checked = True
                                    End Select
                                Else
                                    Нет.Checked = True
                                End If
                                Не_важно.Enabled = True
                                Не_важно.Text = "Не важно"
                            ' A missing value shows Не важно.
                            Case Else
                                If Not (Value Is Nothing) Then
                                    Select Case Value.Наименование
                                        Case "Да"
                                            Да.Checked = True
                                        Case "Нет"
                                            Нет.Checked = True
                                        Case Else
                                            Не_важно.Checked = True
                                    End Select
                                Else
                                    Не_важно.Checked = True
                                End If
                                Не_важно.Enabled = True
                                Не_важно.Text = "Не важно"
                        End Select
                        Не_обновлять = False
                    ' Offers the signs empty, not empty, equals, contains and not contains.
                    ' Without a stored criterion the editor starts with "contains" and empty text.
                    Case "Контекст"
                        Не_обновлять = True
                        With Знак
                            .Visible = True
                            .ClearSelected()
                            .ClearItems()
                            .AddItem("__;пусто")
                            .AddItem("##;не пусто")
                            .AddItem("=;равно")
                            .AddItem("**;содержит")
                            .AddItem("<>;не содержит")
                            .OpenCombo()
                            .CloseCombo()
                        End With
                        Value = ФильтрАналитикаПолучитьЗначения(spid, j)
                        If Not (Value Is Nothing) Then
                            Значение.Text = Value.Наименование
                            Установить_Знак(Value.Знак)
                        Else
                            Установить_Знак("**")
                            Значение.Text = String.Empty
                        End If
                        Надпись_Введите_значение.Visible = True
                        Значение.Visible = True
                        Не_обновлять = False

                    ' The stored lower and upper bounds fill the two date editors. Without a
                    ' stored criterion both are set to 0, with Не_обновлять raised so that
                    ' validation does not write.
                    Case "Дата"
                        Надпись_НачальнаяДата.Visible = True
                        НачальнаяДата.Visible = True
                        Надпись_КонечнаяДата.Visible = True
                        КонечнаяДата.Visible = True
                        Работа_с_интервалами_дат.Visible = True
                        Value = ФильтрАналитикаПолучитьЗначения(spid, j)
                        Не_обновлять = True
                        If Not (Value Is Nothing) Then
                            НачальнаяДата.Text = Value.Значение1
                            КонечнаяДата.Text = Value.Значение2
                        Else
                            НачальнаяДата.Value = 0
                            КонечнаяДата.Value = 0
                        End If
                        Не_обновлять = False
                    ' Same handling as dates, for the two time editors.
                    Case "Время"
                        Надпись_Время1.Visible = True
                        Время1.Visible = True
                        Надпись_Время2.Visible = True
                        Время2.Visible = True
                        Value = ФильтрАналитикаПолучитьЗначения(spid, j)
                        Не_обновлять = True

                        If Not (Value Is Nothing) Then
                            Время1.Text = Value.Значение1
                            Время2.Text = Value.Значение2
                        Else
                            Время1.Value = 0
                            Время2.Value = 0
                        End If
                        Не_обновлять = False
                    ' The sign list depends on the analytics: the shelf-life analytics gets three
                    ' day-based signs, and all others get comparisons plus "[]" for an interval.
                    ' Without a stored criterion the sign is "=" and both values are "0".
                    Case "Число"
                        Значение1.Visible = True
                        Надпись_Значение_с.Text = "Значение :"
                        Надпись_Значение_с.Visible = True
                        Не_обновлять = True
                        With Знак
                            .Visible = True
                            .ClearSelected()
                            .ClearItems()
                            Select Case Аналитика
                                Case "По сроку годности (количество дней)"
                                    .AddItem("=;до просрочки осталось дней >=")
                                    .AddItem(">;просрочено дней >")
                                    .AddItem("<;будет просрочено в течение дней")
                                Case Else
                                    .AddItem("=;равно")
                                    .AddItem("<>;не равно")
                                    .AddItem(">;больше")
                                    .AddItem("<;меньше")
                                    .AddItem("[];в интервале")
                            End Select
                            .OpenCombo()
                            .CloseCombo()
                        End With

                        Value = ФильтрАналитикаПолучитьЗначения(spid, j)
                        If Not (Value Is Nothing) Then
                            Значение1.Text = Value.Значение1
                            Значение2.Text = Value.Значение2
                            Установить_Знак(Value.Знак)
                            ' Only the interval sign shows the second box and relabels the first
                            ' one; Знак_TextChanged does the same when the user changes the sign.
                            If Value.Знак = "[]" Then
                                Надпись_по.Visible = True
                                Значение2.Visible = True
                                Надпись_Значение_с.Text = "Значение с:"
                            End If
                        Else
                            Установить_Знак("=")
                            Значение1.Text = "0"
                            Значение2.Text = "0"
                        End If
                        Не_обновлять = False
                    ' Offers only "by selected" and "except selected". "=" is the starting sign,
                    ' and Init_Список replaces it with the sign stored on the matching elmt rows.
                    Case "Список", "Текст"
                        Не_обновлять = True
                        With Знак
                            .Visible = True
                            .ClearSelected()
                            .ClearItems()
                            .AddItem("=;по выделенным")
                            .AddItem("<>;кроме выделенных")
                            .OpenCombo()
                            .CloseCombo()
                        End With
                        Установить_Знак("=")
                        ФильтрУдаление(spid_for_2_filter)
                        Init_Список()
                        Не_обновлять = False
                End Select

                ' Highlights the tree rows of the newly chosen analytics.
                Select_Аналитика()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Loads the records for the current analytics from RS_Список_записей_по_аналитике_в_фильтре
    ''' and marks those already in the working filter. The tree scan starts below the current-filter
    ''' row and stops at the first root or anlt row, so it reads only the elmt rows of the
    ''' current-filter subtree. Текст rows are matched by name in list column 1, Список rows by
    ''' stored code in column 0, and the stored sign is selected again.
    ''' </summary>
    Sub Init_Список()
        strSQL = "exec RS_Список_записей_по_аналитике_в_фильтре @Аналитика='" & Replace(Аналитика, "'", "''") & _
                                    "',@Наименование_формы='" & Replace(myfilter.Наименование_формы, "'", "''") & _
                                                            "',@spid=" & spid & ",@Без_проверки_прав=1"
        Me.Cursor = Cursors.WaitCursor

        Dim i As Integer
        Dim j As Integer
        Dim t As Object
        With Список
            .Redraw = False
            .SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
            .Styles.Fixed.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
            .Styles.Fixed.TextEffect = C1.Win.C1FlexGrid.TextEffectEnum.Inset

            .Styles.Focus.BackColor = Color.FromArgb(35, 110, 100)
            .Styles.Focus.ForeColor = Color.White
            .Styles.Highlight.BackColor = .Styles.Focus.BackColor
            .Styles.Highlight.ForeColor = .Styles.Focus.ForeColor
            .Styles.EmptyArea.BackColor = .Styles.Normal.BackColor
            .ScrollBars = ScrollBars.Both
            .EditOptions = C1.Win.C1FlexGrid.EditFlags.None
            Заполнить_DataSource(.DataSource, strSQL)
            .ScrollOptions = CType(8, C1.Win.C1FlexGrid.ScrollFlags)
            .Cols.Fixed = 0
            .ExtendLastCol = True
            If .Cols.Count > 1 Then .Cols.Item(0).Visible = False
            ' For "По партиям товара", two more columns are hidden and the Фильтр button is shown,
            ' which opens the nested filter.
            Select Case Аналитика
                Case "По партиям товара"
                    .Cols.Item(1).Visible = False
                    .Cols.Item(2).Visible = False
                    Фильтр.Visible = True
            End Select
            .AutoSizeCols()
            ' Setting Row to -1 means no list row starts out as the cursor row.
            If .Rows.Count > 1 Then .Row = -1
            With Дерево
                For i = 1 To .Rows.Count - 1
                    t = .Rows.Item(i).Item(Дерево_Тип)
                    If t = "fltr" Then


                    ElseIf t = "root" OrElse t = "anlt" Then
                        Exit For
                    ElseIf t = "elmt" Then
                        Список.Redraw = False
                        If .Item(i, Дерево_Аналитика) = Аналитика Then
                            Select Case .Item(i, Дерево_Вид_поля)
                                Case "Текст"
                                    j = Список.FindRow(CStr(.Item(i, Дерево_Наименование)), 1, 1, False, True, True)
                                    ' Requiring j > 0 skips row 0, matching the other loops over
                                    ' the list, which start at row 1.
                                    If j > 0 Then
                                        Список.Rows.Item(j).Selected = True
                                    End If
                                Case "Список"
                                    j = Список.FindRow(.Item(i, Дерево_Код), 1, 0, True)
                                    If j > 0 Then
                                        Список.Rows.Item(j).Selected = True
                                    End If
                            End Select
                            Установить_Знак(CStr(.Item(i, Дерево_Знак)))
                        End If
                        Список.Redraw = True
                    End If
                Next
            End With
            .Visible = True
            .Redraw = True
        End With
        Выделить_все.Visible = True
        Снять_выделение.Visible = True
        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Hides every editor, the list with its two buttons, and Фильтр. Callers then show one group.
    ''' </summary>
    Sub Спрятать_все_поля()
        Знак.Visible = False
        Список.Visible = False
        Значение.Visible = False
        Надпись_Введите_значение.Visible = False
        Выделить_все.Visible = False
        Снять_выделение.Visible = False
        Значение1.Visible = False
        Значение2.Visible = False
        Надпись_Значение_с.Visible = False
        Надпись_по.Visible = False
        Надпись_НачальнаяДата.Visible = False
        НачальнаяДата.Visible = False
        Надпись_КонечнаяДата.Visible = False
        КонечнаяДата.Visible = False
        Работа_с_интервалами_дат.Visible = False
        Надпись_Время1.Visible = False
        Время1.Visible = False
        Надпись_Время2.Visible = False
        Время2.Visible = False
        Да_нет.Visible = False
        Фильтр.Visible = False
    End Sub

    ''' <summary>
    ''' Writes the editor shown on the right into the working filter for spid: the analytics' old
    ''' criteria are deleted and added again by the field kind, then the current filter subtree is
    ''' rebuilt. The analytics code comes from the first tree row with this analytics. Nothing is
    ''' written while Не_обновлять is set.
    ''' </summary>
    Sub Запись_Аналитики()
        If Не_обновлять OrElse String.IsNullOrEmpty(Аналитика) Then Return
        Dim i As Integer = Дерево.FindRow(Аналитика, 0, Дерево_Аналитика, True, True, False)
        If i < 0 Then Return
        Dim j As Integer = CInt(Дерево(i, Дерево_Код_аналитики))
        Dim вид_поля As String = CStr(Дерево(i, Дерево_Вид_поля))
        ' The stored sign is the code held in the hidden column 0 of the current Знак entry.
        Dim код_знака As String = CStr(Знак.Columns.Item(0).Value)
        ФильтрУдаление(spid, j)
        Select Case вид_поля
            Case "Бит"
                ' The checked button's caption is the stored value: Да, Нет, Частично or Не важно.
                If Да.Checked Then
                    ФильтрДобавление(spid, j, Да.Text)
                ElseIf Нет.Checked Then
                    ФильтрДобавление(spid, j, Нет.Text)
                ElseIf Не_важно.Checked Then
                    ФильтрДобавление(spid, j, Не_важно.Text)
                End If
            Case "Контекст"
                ' Empty text is written only after an empty or not-empty sign has been chosen.
                If Знак.SelectedIndex >= 0 AndAlso (Значение.Text <> String.Empty OrElse isEmptyOrNoEmptyChoosed) Then
                    ФильтрДобавление(spid, j, Значение.Text, код_знака)
                End If
            Case "Число"
                ' Both values are sent with every sign; Значение2 is shown only when the sign is
                ' "[]".
                If Знак.SelectedIndex >= 0 Then ФильтрДобавление(spid, j, код_знака, Значение1.Text, Значение2.Text)
            Case "Дата"
                ' Both dates must parse. They are written as an interval with sign "[]", after
                ' being cut down to dd.MM.yy.
                If IsDate(НачальнаяДата.Text) AndAlso IsDate(КонечнаяДата.Text) Then
                    ФильтрДобавление(spid, j, "[]", NormalizeDateTimeString(НачальнаяДата.Text), NormalizeDateTimeString(КонечнаяДата.Text))
                End If
            Case "Время"
                If IsDate(Время1.Text) AndAlso IsDate(Время2.Text) Then
                    ФильтрДобавление(spid, j, "[]", Время1.Text, Время2.Text)
                End If
            Case "Список", "Текст"
                ' One criterion per marked row, keyed by column 0 of the list as Init_Список
                ' looks them up: the code for Список, the name for Текст.
                Dim r As Integer
                For r = 1 To Список.Rows.Count - 1
                    If Список.Rows.Item(r).Selected Then
                        If вид_поля = "Список" Then
                            ФильтрДобавление(spid, j, CInt(Список(r, 0)), код_знака)
                        Else
                            ФильтрДобавление(spid, j, CStr(Список(r, 0)), код_знака)
                        End If
                    End If
                Next
        End Select
        ' Rebuilds the subtree so the tree shows the criteria just written.
        Requery_Дерево()
    End Sub

    ''' <summary>
    ''' Set when the sign with code "__" or "##" is picked. It lets Запись_Аналитики store a
    ''' Контекст criterion whose text is empty.
    ''' </summary>
    Private isEmptyOrNoEmptyChoosed As Boolean

    ''' <summary>
    ''' Ignored while Не_обновлять is set, when no entry is selected, or when the caption is empty.
    ''' Otherwise the second number box is shown for "[]" and hidden for any other sign, and the
    ''' criterion is written.
    ''' </summary>
    Private Sub Знак_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Знак.TextChanged
        If Not Не_обновлять Then
            With Знак
                If .SelectedIndex = -1 Then Return
                Dim i As Integer = Len(.Columns.Item(1).Value.ToString)
                If .Columns.Item(0).Value = "__" OrElse .Columns.Item(0).Value = "##" Then
                    isEmptyOrNoEmptyChoosed = True
                End If
                If i = 0 Then Return
                If Знак.Columns.Item(0).Value = "[]" Then
                    Надпись_по.Visible = True
                    Значение2.Visible = True
                    Надпись_Значение_с.Text = "Значение с:"
                Else
                    Надпись_по.Visible = False
                    Значение2.Visible = False
                    Надпись_Значение_с.Text = "Значение :"
                End If
                Запись_Аналитики()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Selects the first Знак entry that FindString matches in column 0, starting from row 0.
    ''' Without a match the selection stays as it was.
    ''' </summary>
    Sub Установить_Знак(ByVal Строка As String)
        With Знак
            Dim i As Integer = .FindString(Строка, 0, 0)
            If i >= 0 Then
                .SelectedIndex = i
            End If
        End With
    End Sub

    Private Sub Значение_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение.GotFocus
        Значение.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter moves focus to the tree. Leaving the box raises Validated, which writes the criterion.
    ''' </summary>
    Private Sub Значение_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Значение.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                Дерево.Focus()
        End Select
    End Sub

    Private Sub Значение_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение.Validated
        Запись_Аналитики()
    End Sub

    ''' <summary>
    ''' Rebuilds the current-filter subtree. The row 0 node captioned "Текущий фильтр" is removed
    ''' together with its children, the catalogue rows are re-highlighted, and
    ''' Дерево_по_текущему_фильтру is read for spid. fltr rows get the analytics columns, and elmt
    ''' rows also get the sign and code. An empty result leaves the tree without the subtree.
    ''' </summary>
    Sub Requery_Дерево()
        Dim i As Integer
        With Дерево
            .Redraw = False
            ' The old subtree is recognised only by this caption in row 0, column 0.
            If .Item(0, 0) = "Текущий фильтр" Then
                .Rows.Item(0).Node.RemoveNode()
            End If
            .Redraw = True
            ' Runs before the reload, so only catalogue rows are marked here; matching fltr rows
            ' get My_Select while they are added below.
            Select_Аналитика()
            Dim rdr As SqlDataReader
            strSQL = "Дерево_по_текущему_фильтру " & spid
            Try
                rdr = Заполнить_Reader(strSQL)
                With rdr
                    If .HasRows = False Then
                        .Close()
                        Return
                    End If
                End With
                .Redraw = False
                With rdr
                    Do While .Read
                        i = Add_to_Дерево(CStr(rdr("Тип")), CStr(rdr("Родитель")), CStr(rdr("Наименование")))
                        If i >= 0 Then
                            Дерево(i, Дерево_Тип) = rdr("Тип")
                            Select Case rdr("Тип")
                                ' The current-filter row gets an empty analytics, kind and field
                                ' kind, and code 0. Set_Список_RowSource therefore shows no editor
                                ' for it.
                                Case "cur_fltr"
                                    Дерево(i, Дерево_Вид_аналитики) = String.Empty
                                    Дерево(i, Дерево_Аналитика) = String.Empty
                                    Дерево(i, Дерево_Вид_поля) = String.Empty
                                    Дерево(i, Дерево_Код_аналитики) = 0
                                Case "fltr"
                                    Дерево(i, Дерево_Вид_аналитики) = rdr("Вид аналитики")
                                    Дерево(i, Дерево_Аналитика) = rdr("Аналитика")
                                    Дерево(i, Дерево_Вид_поля) = rdr("Вид поля")
                                    Дерево(i, Дерево_Код_аналитики) = rdr("Код аналитики")
                                    If Дерево(i, Дерево_Аналитика) = Аналитика Then
                                        Дерево.Rows.Item(i).Style = Дерево.Styles("My_Select")
                                    End If
                                Case "elmt"
                                    Дерево(i, Дерево_Вид_аналитики) = rdr("Вид аналитики")
                                    Дерево(i, Дерево_Аналитика) = rdr("Аналитика")
                                    Дерево(i, Дерево_Вид_поля) = rdr("Вид поля")
                                    Дерево(i, Дерево_Код_аналитики) = rdr("Код аналитики")
                                    Дерево(i, Дерево_Знак) = rdr("Знак")
                                    Дерево(i, Дерево_Код) = rdr("Код")
                            End Select
                        End If
                    Loop
                    .Close()
                End With
                ' Scrolls back to the top, where the rebuilt subtree sits.
                .ShowCell(0, 0)
                .Redraw = True
            Catch ex As Exception
                ' On error the reader is closed if it is still open, drawing is turned back on and
                ' the message is shown.
                If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then rdr.Close()
                .Redraw = True
                MessageBox.Show(Me, String.Format("Ошибка" & vbNewLine & "{0}", ex.Message), String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End With
    End Sub

    ''' <summary>
    ''' Gives every fltr and anlt row of the chosen analytics the My_Select style and every other
    ''' such row the Normal style. Each match moves the cursor, and the loop runs bottom-up, so the
    ''' cursor ends on the topmost match. Redraw is False, so Дерево_AfterRowColChange does not
    ''' reload the editors. The whole method is skipped during the first load.
    ''' </summary>
    Sub Select_Аналитика()
        If Аналитика <> "Первая прорисовка дерева" Then
            Dim i As Integer
            With Дерево
                .Redraw = False
                For i = .Rows.Count - 1 To 1 Step -1
                    Dim t As Object = .Rows.Item(i).Item(Дерево_Тип)
                    If t = "fltr" OrElse t = "anlt" Then
                        If Дерево(i, Дерево_Аналитика) = Аналитика Then
                            .Rows.Item(i).Style = Дерево.Styles("My_Select")
                            .Row = i
                        Else
                            .Rows.Item(i).Style = .Styles.Normal
                        End If
                    End If
                Next
                .Redraw = True
            End With
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation when the list has more than 30 rows. For example, with 31 rows the
    ''' prompt names 31, and rows 1 to 30 are then marked. Redraw is off during marking, so there is
    ''' a single write at the end.
    ''' </summary>
    Private Sub Выделить_все_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Выделить_все.Click
        Dim t As Integer
        With Список
            t = .Rows.Count
            If t > 30 Then
                If MsgBox("Действительно выделить " & t & " элементов списка ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
            .Redraw = False
            For t = 1 To .Rows.Count - 1
                .Rows.Item(t).Selected = True
            Next
            .Redraw = True
            Запись_Аналитики()
        End With
    End Sub

    ''' <summary>
    ''' Unmarks rows 1 onward with Redraw off, then writes once. With nothing marked, the analytics
    ''' is left with no criterion.
    ''' </summary>
    Private Sub Снять_выделение_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Снять_выделение.Click
        Dim i As Integer
        With Список
            .Redraw = False
            For i = 1 To .Rows.Count - 1
                .Rows.Item(i).Selected = False
            Next
            .Redraw = True
            Запись_Аналитики()
        End With
    End Sub

    ''' <summary>
    ''' Only selection changes made while Redraw is on reach Запись_Аналитики. Code that marks rows
    ''' turns Redraw off first.
    ''' </summary>
    Private Sub Список_AfterSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles Список.AfterSelChange
        If Список.Redraw Then
            Запись_Аналитики()
        End If
    End Sub

    ''' <summary>
    ''' Removes the criteria of the analytics under the tree cursor. It does nothing when no
    ''' analytics is shown or when the cursor is on row 0 or on no row. The cursor then moves to row
    ''' 0, whose analytics is empty, so the editors are hidden and Аналитика is cleared. Errors from
    ''' that step are ignored, and the tree is rebuilt.
    ''' </summary>
    Sub Delete_filter()
        Dim i As Integer
        Dim j As Long
        If Аналитика = String.Empty Then Return
        With Дерево
            i = .Row
            If i < 1 Then Exit Sub

            j = CLng(.Item(i, Дерево_Код_аналитики))
            ФильтрУдаление(spid, j)
            .Row = 0
            Try
                Set_Список_RowSource()
            Catch ex As Exception

            End Try
            Requery_Дерево()
        End With
    End Sub

    ''' <summary>
    ''' Reduces a date text to dd.MM.yy by position. It takes characters 0–1 and 3–4, then 6–7 for
    ''' 8-character text and otherwise 8–9, which are the last two year digits of dd.MM.yyyy.
    ''' "dd.MM.yyyy" therefore becomes "dd.MM.yy". Any other length below 10 makes Substring throw.
    ''' </summary>
    Private Function NormalizeDateTimeString(ByVal s As String) As String
        Dim result As StringBuilder = New StringBuilder
        result.Append(s.Substring(0, 2)).Append("."c)
        result.Append(s.Substring(3, 2)).Append("."c)
        If s.Length = 8 Then
            result.Append(s.Substring(6, 2))
        Else
            result.Append(s.Substring(8, 2))
        End If
        Return result.ToString
    End Function

    '*****************************Начало фильтр поля "Число"                    *********************************
    Private Sub Значение1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение1.GotFocus
        Значение1.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter moves to the second box when the interval sign is shown, and otherwise to the tree.
    ''' Leaving the box raises Validating, which converts and writes the value.
    ''' </summary>
    Private Sub Значение1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Значение1.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                If Значение2.Visible Then
                    Значение2.Focus()
                Else
                    Дерево.Focus()
                End If

        End Select
    End Sub

    Private Sub Значение2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Значение2.GotFocus
        Значение2.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter moves back to the first box, which is visible whenever the second one is.
    ''' </summary>
    Private Sub Значение2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Значение2.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                If Значение1.Visible Then
                    Значение1.Focus()
                Else
                    Дерево.Focus()
                End If

        End Select
    End Sub

    Private Sub Значение1_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Значение1.Validating
        ' Mono validates every box when the form closes, hidden ones too: a hidden editor holds nothing to check.
        If Not Значение1.Visible Then Exit Sub
        ' Valid input is replaced by its converted form and written. Invalid input shows a message
        ' and cancels the focus change.
        Dim RateStr As String = Конвертация_текста_в_число(Значение1.Text)
        If String.IsNullOrEmpty(RateStr) Then
            MsgBox("Введите число")
            e.Cancel = True
        Else
            Значение1.Text = RateStr
            Запись_Аналитики()
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed number text with any dot replaced by a comma before IsNumeric checks it,
    ''' or an empty string if it is not numeric. For the listed day counts and counter codes, CLng
    ''' turns the value into a whole number using VB rounding. Under a comma-decimal culture, "2.5"
    ''' gives "2" and "3.5" gives "4".
    ''' </summary>
    Function Конвертация_текста_в_число(ByVal s As String) As String
        s = Replace(s.Trim, ".", ",")
        If IsNumeric(s) = False Then Return String.Empty
        Select Case Аналитика
            Case "По сроку годности (количество дней)", "По количеству дней отсрочки платежа", _
                "По коду-счетчику документа", "По коду-счетчику товара", "По коду-счетчику партии товара", _
                "По количеству дней отсрочки платежа в договоре", "По количеству дней до окончания лицензии", _
                "По коду-счетчику партнера"
                s = CLng(s).ToString
        End Select

        Return s
    End Function

    Private Sub Значение2_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Значение2.Validating
        If Not Значение2.Visible Then Exit Sub
        ' Same checks as for Значение1; a hidden box is skipped.
        Dim RateStr As String = Конвертация_текста_в_число(Значение2.Text)
        If String.IsNullOrEmpty(RateStr) Then
            MsgBox("Введите число")
            e.Cancel = True
        Else
            Значение2.Text = RateStr
            Запись_Аналитики()
        End If
    End Sub
    '*****************************Конец фильтр поля "Число"                    *********************************

    '*****************************Начало фильтр поля "Дата"                    *********************************

    Private Sub НачальнаяДата_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles НачальнаяДата.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                КонечнаяДата.Focus()
        End Select

    End Sub

    ''' <summary>
    ''' Skipped while Не_обновлять is set or the editor is hidden. Text that is not a date cancels
    ''' leaving the editor. An empty end date moves focus there instead of checking the pair.
    ''' </summary>
    Private Sub НачальнаяДата_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles НачальнаяДата.Validating
        If Не_обновлять OrElse Not НачальнаяДата.Visible Then Exit Sub
        If Not IsDate(НачальнаяДата.Text) Then
            MsgBox("Введите дату")
            e.Cancel = True
        ElseIf КонечнаяДата.Text = String.Empty Then
            КонечнаяДата.Focus()
        Else
            Проверка_Дат()
        End If

    End Sub

    Private Sub КонечнаяДата_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles КонечнаяДата.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                Дерево.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' A bad end date cancels leaving the editor; otherwise the pair is checked and written.
    ''' </summary>
    Private Sub КонечнаяДата_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles КонечнаяДата.Validating
        If Не_обновлять OrElse Not КонечнаяДата.Visible Then Exit Sub
        If Not IsDate(КонечнаяДата.Text) Then
            MsgBox("Введите дату")
            e.Cancel = True
        Else
            Проверка_Дат()
        End If

    End Sub

    ''' <summary>
    ''' Raises Не_обновлять around the interval dialog, which receives this form, so the date
    ''' Validating handlers skip while it changes the editors. Afterwards the pair is checked and
    ''' written once.
    ''' </summary>
    Private Sub Работа_с_интервалами_дат_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Работа_с_интервалами_дат.Click
        Dim f As Интервалы_дат
        Не_обновлять = True
        f = New Интервалы_дат(Me)
        f.ShowDialog()
        f.Dispose()
        Не_обновлять = False
        Проверка_Дат()
    End Sub

    ''' <summary>
    ''' A start date later than the end date shows a message and returns focus to the start;
    ''' otherwise the interval is written. CDate throws on unparsable text.
    ''' </summary>
    Sub Проверка_Дат()
        If CDate(НачальнаяДата.Text) > CDate(КонечнаяДата.Text) Then
            MsgBox("Начальная дата не должна быть больше конечной.")
            НачальнаяДата.Focus()
        Else
            Запись_Аналитики()
        End If
    End Sub

    '*****************************Конец фильтр поля "Дата"                    *********************************

    '*****************************Начало фильтр поля "Время"                    *********************************
    Sub Проверка_Времени()
        ' Same rule for the two times: an earlier second time shows a message, otherwise the
        ' interval is written.
        If CDate(Время1.Text) > CDate(Время2.Text) Then
            MsgBox("Первое время не должно быть больше второго.")
            Время1.Focus()
        Else
            Запись_Аналитики()
        End If
    End Sub


    Private Sub Время1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Время1.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                Время2.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' Same flow as the start date: bad text cancels leaving the editor, and an empty second time
    ''' moves focus there.
    ''' </summary>
    Private Sub Время1_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Время1.Validating
        If Не_обновлять OrElse Not Время1.Visible Then Exit Sub
        If Not IsDate(Время1.Text) Then
            MsgBox("Введите время")
            e.Cancel = True
        ElseIf Время2.Text = String.Empty Then
            Время2.Focus()
        Else
            Проверка_Времени()
        End If

    End Sub

    Private Sub Время2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Время2.KeyPress
        Select Case Asc(e.KeyChar)
            Case Keys.Enter
                Дерево.Focus()
        End Select
    End Sub

    Private Sub Время2_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Время2.Validating
        If Не_обновлять OrElse Not Время2.Visible Then Exit Sub
        If Not IsDate(Время2.Text) Then
            MsgBox("Введите время")
            e.Cancel = True
        Else
            Проверка_Времени()
        End If

    End Sub
    '*****************************Конец фильтр поля "Время"                    *********************************

    '*****************************Начало фильтр поля "Бит"                    *********************************

    Private Sub Да_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Да.CheckedChanged
        ' Ignored while Set_Список_RowSource sets the buttons. A user click writes the caption of
        ' whichever button is checked.
        If Не_обновлять Then Return
        Запись_Аналитики()
    End Sub

    Private Sub Нет_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Нет.CheckedChanged
        If Не_обновлять Then Return
        Запись_Аналитики()
    End Sub

    Private Sub Не_важно_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Не_важно.CheckedChanged
        If Не_обновлять Then Return
        Запись_Аналитики()
    End Sub

    '*****************************Конец фильтр поля "Бит"                    *********************************

    Private Sub Фильтр_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Фильтр.Click
        ' Acts only for "По партиям товара". It opens a nested instance keyed by the form name
        ' "Работа с фильтром.По партиям товара" that edits spid_for_2_filter. Because that spid is
        ' nonzero, the child's Load keeps its criteria. The list is reloaded after the child
        ' closes.
        Select Case Аналитика
            Case "По партиям товара"
                Dim f As Работа_с_фильтром = New Работа_с_фильтром(Me)

                f.myfilter.Наименование_формы = "Работа с фильтром.По партиям товара"
                f.myfilter.spid = spid_for_2_filter
                f.ShowDialog()
                f.Dispose()
                Init_Список()
        End Select
    End Sub

    ''' <summary>
    ''' Picking another saved filter restores it into the working filter, unless code is filling the
    ''' list.
    ''' </summary>
    Private Sub Сохраненные_фильтры_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Сохраненные_фильтры.TextChanged
        If Не_обновлять Then Return
        Сохраненные_фильтры_Requery()
    End Sub

    ''' <summary>
    ''' If the default entry is already selected, assigning it again changes no text, so it is
    ''' restored directly. Otherwise assigning it raises TextChanged, which restores it.
    ''' </summary>
    Private Sub Удалить_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Удалить.Click
        If Сохраненные_фильтры.Text = DefaultFilter Then
            Сохраненные_фильтры_Requery()
            Requery_Дерево()
        Else
            Сохраненные_фильтры.Text = DefaultFilter
        End If
    End Sub

    ''' <summary>
    ''' Restores the chosen entry into the working filter. The last filter, the default filter and a
    ''' named filter each use their own procedure, with names quoted by doubling single quotes.
    ''' Afterwards the shown analytics is cleared, the editors are hidden and the tree is rebuilt.
    ''' </summary>
    Sub Сохраненные_фильтры_Requery()
        On Error GoTo err_

        With Сохраненные_фильтры
            Select Case .Text
                Case LastFilter
                    strSQL = "exec Фильтр_восстановление " & spid
                    strSQL &= ",'" & Replace(myfilter.Наименование_формы, "'", "''") & "'"
                Case DefaultFilter
                    strSQL = "exec Фильтр_по_умолчанию " & spid
                    strSQL &= ",'" & Replace(myfilter.Наименование_формы, "'", "''") & "'"
                Case Else
                    strSQL = "exec Фильтр_восстановление_именованного " & spid
                    strSQL &= ",'" & Replace(myfilter.Наименование_формы, "'", "''") & "'"
                    strSQL &= ",'" & Replace(.Text, "'", "''") & "'"
            End Select
        End With


        Cmd_ExecuteNonQuery(strSQL)
        Аналитика = String.Empty
        Вид_аналитики = String.Empty
        Спрятать_все_поля()
        Requery_Дерево()

        Exit Sub
err_:
        If Вопрос_при_ошибке() = vbRetry Then Resume
    End Sub

    Private Sub Запись_фильтра_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Запись_фильтра.Click

        ' A working filter with no criteria is not saved.
        If ФильтрКоличествоЗаписей(spid) = 0 Then
            MsgBox("Фильтр не настроен.")
            Exit Sub
        End If

        With Сохраненные_фильтры
            Select Case .Text
                ' Saving onto the "last" entry does nothing.
                Case LastFilter

                ' With the default entry selected, a new saved filter is created through the
                ' new-record dialog for Фильтр_в_формах. A positive new code reloads the list and
                ' selects the new name.
                Case DefaultFilter
                    Dim s As String
                    Dim i As Integer
                    Using f As New Новая_запись
                        f.Таблица = "Фильтр_в_формах"
                        f.spid = spid
                        f.Наименование_формы = myfilter.Наименование_формы
                        With f
                            .ShowDialog(Me)
                            i = .Новый_Код
                            s = .Новое_Наименование
                        End With
                        If i > 0 Then
                            Init_Сохраненные_фильтры()
                            Установить_Сохраненные_фильтры(s)
                        End If
                    End Using

                ' A named entry is overwritten by Фильтр_изменение after confirmation. A return
                ' value of -1 shows the procedure's @Сообщение text.
                Case Else
                    If MessageBox.Show(Me, "Переписать сохраненный фильтр?", "Внимание!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                        Exit Sub
                    End If
                    Using cmd As SqlCommand = Главный.cnn.CreateCommand
                        cmd.CommandText = "Фильтр_изменение"
                        cmd.CommandType = CommandType.StoredProcedure
                        ' One hour, in seconds.
                        cmd.CommandTimeout = 3600
                        cmd.Parameters.AddWithValue("@spid", spid)
                        cmd.Parameters.AddWithValue("@Наименование_формы", myfilter.Наименование_формы)
                        cmd.Parameters.AddWithValue("@Наименование", Сохраненные_фильтры.Text)
                        cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                        cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output
                        cmd.ExecuteNonQuery()
                        If cmd.Parameters("Return").Value = -1 Then
                            MessageBox.Show(Me, CStr(cmd.Parameters("@Сообщение").Value), "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End Using
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Opens the table dialog for saved filters and reads back the CodFilter it leaves. The
    ''' selection becomes the name for that code, then the name for the code passed in, then the
    ''' default entry. The chosen entry is always restored afterwards.
    ''' </summary>
    Private Sub Работа_с_сохраненными_фильтрами_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Работа_с_сохраненными_фильтрами.Click
        Dim res As Integer = 0
        Using f As Работа_с_таблицей = New Работа_с_таблицей
            f.CodFilter = CodFilter
            f.Таблица = "Фильтр_в_формах"
            f.Наименование_формы = myfilter.Наименование_формы
            f.ShowOptionDefaultFilter = ShowOptionDefaultFilter
            f.ShowDialog(Me)
            res = f.CodFilter
        End Using
        Init_Сохраненные_фильтры()
        Dim filter_name As String = Nothing
        If res > 0 Then
            filter_name = FindSavedFilterName(res)
            If String.IsNullOrEmpty(filter_name) AndAlso CodFilter <> 0 Then
                filter_name = FindSavedFilterName(CodFilter)
            End If
        End If
        If String.IsNullOrEmpty(filter_name) Then
            Установить_Сохраненные_фильтры(DefaultFilter)
        Else
            Установить_Сохраненные_фильтры(filter_name)
        End If
        Сохраненные_фильтры_Requery()
    End Sub

    ''' <summary>
    ''' Scans the rows of the combo's bound table for the code and returns its name, or Nothing when
    ''' the code is absent.
    ''' </summary>
    Private Function FindSavedFilterName(ByVal cod As Integer) As String
        For Each row As DataRow In CType(Сохраненные_фильтры.DataSource, DataTable).Rows
            If row("Код фильтра в форме") = cod Then
                Return CStr(row("Наименование"))
            End If
        Next
        Return Nothing
    End Function

End Class
