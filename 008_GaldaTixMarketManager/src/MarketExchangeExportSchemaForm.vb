' Lets the user pick an export schema from a list and edit its settings, writing each change at
' once to the [Схемы экспорта] table and, for report-based schemas, to the linked custom report's
' fields, date interval and filter. The constructor fills the lookup lists and then shows the
' passed schema through Переход_на_запись, the routine that copies the current schema into the
' controls and reloads the field grid and the action list. The combo-box SelectedIndexChanged
' handlers ignore changes unless the control has focus, so values set by code while a schema is
' shown never trigger writes. Each handler compares the new value with the in-memory schema, runs
' an UPDATE keyed by the schema Id, and copies the value into the object only after the statement
' succeeds, keeping object and row in step. SelectedSchema and SchemasListChanged let the caller
' read the last shown schema and whether a schema was added or had its template or export path
' changed.
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Data
Imports GaldaTix.Utils.MarketExchange
Imports GaldaTix.Utils.Forms
Imports System.Windows.Forms
Imports Market_lib
Imports System.IO
Imports System.Data.SqlClient
Imports System.Reflection
Imports GaldaTix.Utils.Db

''' <summary> Форма работы со схемами экспорта </summary>
Public Class MarketExchangeExportSchemaForm
    ''' <summary> Выбранная схема </summary>
    Public ReadOnly Property SelectedSchema() As MarketExportSchema
        Get
            ' Holds whichever schema was shown last, so after the dialog closes the caller gets
            ' the user's final choice, not necessarily the one passed to the constructor.
            Return _exportSchema
        End Get
    End Property
    ''' <summary> Список схем менялся </summary>
    Public ReadOnly Property SchemasListChanged() As Boolean
        Get
            ' Set to True only when a schema is added or its template path or export path is
            ' written; other property edits leave it False.
            Return _listChanged
        End Get
    End Property
    ''' <summary>
    ''' The schema currently shown; every edit handler keys its UPDATE on this object's Id and
    ''' mirrors the stored value back into it.
    ''' </summary>
    Private _exportSchema As MarketExportSchema
    '   признак изменения
    Private _listChanged As Boolean
    '   загрузка таблицы завершена
    Private _formLoaded As Boolean = False
    '   источник таблицы полей
    Private _fieldsBindingSource As BindingSource
    '   таблица полей
    Private _fieldsDataTable As DataTable
    '   имя таблицы отчетов
    Public Const ReportFormName As String = "Экспорт XML"
    '   имя таблицы прайсов
    Public Const PriceListFormName As String = "Прайсы"
    ''' <summary>
    ''' Shown in the export path box in place of a NULL path; UpdateExportPath turns this text back
    ''' into NULL when saving.
    ''' </summary>
    Public Const NullExportPath As String = "(Как в шаблоне)"
    '   индексы колонок таблицы полей
    Private _selectedColIndex As Integer
    ''' <summary>
    ''' The grid column indexes are captured once in InitGrid so the cell events can read the tick,
    ''' field code and record code of a row by index.
    ''' </summary>
    Private _fieldIdColIndex As Integer
    Private _auxIdColIndex As Integer
    ''' <summary> Создание формы работы со схемами экспорта </summary>
    Public Sub New(ByVal exportSchema As MarketExportSchema)
        '   Инициализация элементов формы
        InitializeComponent()
        '   Инициализация таблицы полей
        InitGrid()
        '   Загрузка интервалов дат
        LoadDateIntervals()
        '   Загрузка статуса
        LoadStatuses()
        '   Загрузка списка схем
        LoadSchemas()
        '   Инициализация кодировок
        InitEncodings()
        '   Изменение списка не было пока
        _listChanged = False
        '   форма загрузилась
        _formLoaded = True
        '   переход на запись
        Переход_на_запись(exportSchema)
    End Sub
    ''' <summary> Инициализация табличной части </summary>
    Private Sub InitGrid()
        '   Значения идентификаторов
        _selectedColIndex = SelectedCol.Index
        ' These indexes come from the designer columns, so they stay valid however the bound
        ' DataTable columns are ordered.
        _fieldIdColIndex = FieldIdCol.Index
        _auxIdColIndex = AuxIdCol.Index
        '   Свойства привязки полей гриду
        OrderCol.DataPropertyName = "Order"
        ' Each DataTable column below is named after its grid column's DataPropertyName, which is
        ' what binds the two; renaming one side without the other leaves that grid column empty.
        SelectedCol.DataPropertyName = "Selected"
        NameCol.DataPropertyName = "Name"
        TableCol.DataPropertyName = "Table"
        AuxIdCol.DataPropertyName = "AuxId"
        FieldIdCol.DataPropertyName = "FieldId"
        '   Создание пустой таблицы для табличной части
        _fieldsDataTable = New DataTable()
        '   типы колнок таблицы для соответствия типов полей sql
        _fieldsDataTable.Columns.Add(OrderCol.DataPropertyName, GetType(Integer))
        ' Typing the columns as Integer and Boolean lets the tick column hold real Boolean values
        ' that CBool in FieldsDataGrid_CellValueChanged can read.
        _fieldsDataTable.Columns.Add(SelectedCol.DataPropertyName, GetType(Boolean))
        _fieldsDataTable.Columns.Add(NameCol.DataPropertyName)
        _fieldsDataTable.Columns.Add(TableCol.DataPropertyName)
        _fieldsDataTable.Columns.Add(AuxIdCol.DataPropertyName, GetType(Integer))
        _fieldsDataTable.Columns.Add(FieldIdCol.DataPropertyName, GetType(Integer))
        '   Создание источника привязки
        _fieldsBindingSource = New BindingSource()
        ' Going through a BindingSource gives Position and Find, used by RequeryFields and the
        ' Home/End key handler to move the current row.
        _fieldsBindingSource.DataSource = _fieldsDataTable
        '   Привязка к таблице
        FieldsDataGrid.DataSource = _fieldsBindingSource
    End Sub
    ''' <summary> Загрузка списка схем </summary>
    ''' <param name="selectId">Код выбираемой схемы или 0 если не надо выбор</param>
    Private Sub LoadSchemas(Optional ByVal selectId As Long = 0)
        '   Загрузка схем экспорта
        ExchangeSchemasListBox.DataSource = MarketExportSchema.SelectAll(CONF.ServiceConnectionString)
        '   если передали схему, то переходим на нее
        If selectId > 0 Then
            Переход_на_запись(SearchExchangeSchemaById(selectId))
        End If
    End Sub
    ''' <summary> Загрузка списка интервалов дат </summary>
    Private Sub LoadDateIntervals()
        ' The Open call sits outside the Try, so a failure to connect is not caught here and
        ' leaves the constructor; a failure while reading shows a message and leaves the combo
        ' empty.
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                '   Выберем интервалы дат и сделаем из них массив строк
                Dim arr As String() = MarketDbUtils.GetRelativeDateIntervalNamesList(cnn).ToArray()
                '   Очищаем список интервалов
                dateIntervalComboBox.Items.Clear()
                '   Накидаем туда Элементов
                dateIntervalComboBox.Items.AddRange(arr)
            Catch ex As Exception
                MsgBox("Ошибка загрузки интервалов дат" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> Загрузка списка статусов </summary>
    Private Sub LoadStatuses()
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                ' Statuses are appended in reader order from the column "Статусы документа"; the
                ' list is not cleared first, which is fine because the constructor calls this
                ' once.
                Using cmd As SqlCommand = cnn.CreateCommand()
                    cmd.CommandText = "EXEC RS_Список_статусов_документа @Код_типа_операции = 2"
                    cmd.CommandType = CommandType.Text
                    '   Место загрузки в цикле
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            StatusComboBox.Items.Add(CStr(reader("Статусы документа")))
                        End While
                        reader.Close()
                    End Using
                End Using
            Catch ex As Exception
                MsgBox("Ошибка загрузки статусов документа" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> Инициализация кодировок </summary>
    Private Sub InitEncodings()
        '   Кодировки
        Dim encodings As New Dictionary(Of String, Integer)
        ' Keys are the names shown in the combo and values are the integers stored as the schema's
        ' Encoding; Переход_на_запись selects an entry by matching SelectedValue against that
        ' stored number.
        encodings.Add("Windows-1251", 1251)
        encodings.Add("KOI-8R", 20866)
        encodings.Add("MSDOS", &H362I)
        encodings.Add("OEM", &H357I)
        encodings.Add("UTF-8", 65001)
        EncodingComboBox.DisplayMember = "Key"
        ' The BindingSource over the dictionary yields KeyValuePair items, so DisplayMember "Key"
        ' and ValueMember "Value" pick the name and the number of each pair.
        EncodingComboBox.ValueMember = "Value"
        '   Бинд
        Dim encodingsBind As New BindingSource
        encodingsBind.DataSource = encodings
        EncodingComboBox.DataSource = encodingsBind
    End Sub
    ''' <summary> Переход на запись </summary>
    ''' <param name="exportSchema">Схема, на которую перешли или Nothing, обновить текущую</param>
    Private Sub Переход_на_запись(Optional ByVal exportSchema As MarketExportSchema = Nothing)
        ' While the constructor is still loading, setting the list box DataSource fires its
        ' selection handler; this guard makes that call only record the selected schema without
        ' touching controls that are not ready yet.
        If Not _formLoaded Then Return
        '   перешли на другую схему
        If exportSchema IsNot Nothing Then
            _exportSchema = exportSchema
            ' Keeps the list selection in step with the shown schema when the schema comes from
            ' the constructor or LoadSchemas rather than from a click in the list.
            ExchangeSchemasListBox.SelectedItem = exportSchema
        End If
        '   Отображение выбранных элементов
        If _exportSchema Is Nothing Then Return
        '   Загрузка данных в форму
        SchemaNameTextBox.Text = _exportSchema.Name
        TemplateFilePathTextBox.Text = _exportSchema.TemplateFilePath
        EncodingComboBox.SelectedValue = _exportSchema.Encoding
        DecimalSeparatorComboBox.Text = _exportSchema.DecimalSeparator
        DateFormatComboBox.Text = _exportSchema.DateFormat
        StatusComboBox.Text = _exportSchema.ExportedStatus
        If _exportSchema.ExportPath Is Nothing Then
            ExportPathTextBox.Text = NullExportPath
        Else
            ExportPathTextBox.Text = _exportSchema.ExportPath
        End If
        ' Schema type values start at 1 while combo indexes start at 0, so a type value of 1
        ' selects index 0 and, on the next line, disables the structure button.
        SchemaTypeComboBox.SelectedIndex = _exportSchema.ExportSchemaType.Value - 1
        '   Редактирование структуры доступно для всех видов схем, кроме первого
        StructureEditButton.Enabled = (SchemaTypeComboBox.SelectedIndex > 0)
        '   Если отчет по датам, то выводим инфу по датам
        If _exportSchema.ReportId <= 0 Then
            '   Не настраиваемый отчет. Временно
            dateIntervalComboBox.Visible = False
            dateIntervalLabel.Visible = False
        Else
            dateIntervalComboBox.Visible = True
            dateIntervalLabel.Visible = True
            Using cnn As New SqlConnection(CONF.ServiceConnectionString)
                cnn.Open()
                Try
                    ' Only schemas tied to a custom report (ReportId above 0) have a date
                    ' interval; an empty or NULL name clears the combo selection rather than
                    ' keeping the previous schema's value.
                    Dim dateIntervalName As String = MarketDbUtils.GetReportDateIntervalName(cnn, _exportSchema.ReportId)
                    '   Если дата пустая (null), то убираем значение из комбо, если не пусто, пытаемся найти в списке
                    If String.IsNullOrEmpty(dateIntervalName) Then
                        dateIntervalComboBox.SelectedIndex = -1
                    Else
                        dateIntervalComboBox.SelectedItem = dateIntervalName
                    End If
                Catch ex As Exception
                    MsgBox("Ошибка получения данных о настраиваемом отчете" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
                Finally
                    cnn.Close()
                End Try
            End Using
        End If
        '   Показываем статус только в случае экспорта в Эксель
        StatusComboBox.Visible = (_exportSchema.ExportSchemaType = MarketExportSchemaType.DocsToExcel)
        '   Путь к шаблону можно вводить вручную только для XML, TMS, маршрутных листов
        If _
            _exportSchema.ExportSchemaType = MarketExportSchemaType.DocumentsToXml _
            Or _exportSchema.ExportSchemaType = MarketExportSchemaType.DocumentsToTms _
            Or _exportSchema.ExportSchemaType = MarketExportSchemaType.RoutesToTMS _
        Then
            ' This ReadOnly flag also decides whether the browse button opens a file dialog
            ' (editable) or a folder dialog (read-only).
            TemplateFilePathTextBox.ReadOnly = False
        Else
            TemplateFilePathTextBox.ReadOnly = True
        End If
        '   перезагружаем список полей
        RequeryFields()
        '   Действие перед выгрузкой
        If _exportSchema.ActionType Is Nothing Then
            ' A NULL action type maps to index 0, the same index that keeps the action item combo
            ' disabled in RequeryActionItems.
            ActionTypeComboBox.SelectedIndex = 0
        Else
            ActionTypeComboBox.SelectedIndex = _exportSchema.ActionType
        End If
        '   Перечитываем действия
        RequeryActionItems()
        '   Код действия
        If (ActionTypeComboBox.SelectedIndex > 0) And _exportSchema.ActionItemId IsNot Nothing Then
            ' The action item list was just rebuilt by RequeryActionItems, so the stored
            ' ActionItemId is matched against the fresh StringWithId entries; if none matches, no
            ' item is selected.
            For Each arg As StringWithId In ActionItemIdComboBox.Items
                If arg.Id = _exportSchema.ActionItemId Then
                    ActionItemIdComboBox.SelectedItem = arg
                    Exit For
                End If
            Next
        End If
        ' Repaints once after all controls are updated so the switch to the new schema appears in
        ' a single step.
        Refresh()
    End Sub
    ''' <summary> Перечитывание полей отчета </summary>
    ''' <param name="fieldId">Код поля, которое нужно выбрать по окончании перечитывания</param>
    Private Sub RequeryFields(Optional ByVal fieldId As Integer = 0)
        ' Schemas without a custom report have no fields or filter, so the grid, its label and the
        ' filter button are hidden and no query is made.
        If _exportSchema.ReportId < 1 Then
            FieldsDataGrid.Visible = False
            fieldsGridLabel.Visible = False
            FilterEditButton.Visible = False
            Return
        Else
            Me.FieldsDataGrid.Visible = True
            Me.fieldsGridLabel.Visible = True
            Me.FilterEditButton.Visible = True
        End If
        ' The grid leaves the edit of a ticked cell first (its value is committed already): Mono's
        ' grid refilled under an open edit fails on the next click (OnCellLeave of a row gone).
        FieldsDataGrid.CancelEdit()
        '   Очищаем таблицу полей
        _fieldsDataTable.Clear()
        '   Загружаем список полей отчета
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd As SqlCommand = cnn.CreateCommand()
                    cmd.CommandText = "mm_Список_полей_отчетов_по_справочнику"
                    cmd.CommandType = CommandType.StoredProcedure
                    '   Параметры процедуры
                    cmd.Parameters.Add("@Справочник", SqlDbType.VarChar, 100).Value = ReportFormName
                    cmd.Parameters.Add("@Код_отчета", SqlDbType.Int).Value = CInt(Me._exportSchema.ReportId)
                    '   Место загрузки в цикле
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        '   Загрузка данных
                        While reader.Read()
                            '   Данные строки
                            Dim _row(5) As Object
                            '   код записи может быть NULL
                            If IsDBNull(reader("Код записи")) Then
                                ' A NULL record code becomes 0 in the Order column, so such rows
                                ' still load into the Integer column.
                                _row(0) = 0
                            Else
                                _row(0) = CInt(reader("Код записи"))
                            End If
                            ' Array positions 0 to 5 follow the column order built in InitGrid:
                            ' Order, Selected, Name, Table, AuxId, FieldId.
                            _row(1) = CBool(reader("Выбор"))
                            _row(2) = CStr(reader("Наименование"))
                            _row(3) = CStr(reader("Справочник"))
                            _row(4) = CInt(reader("Код записи в таблице"))  '  код записи в таблице фильтра
                            _row(5) = CInt(reader("Код поля")) 'код поля фильтра
                            _fieldsDataTable.Rows.Add(_row)
                        End While
                        reader.Close()
                    End Using
                End Using
            Catch ex As Exception
                ' On failure the grid shows one row with "<Ошибка>" as the name and the exception
                ' message in the table column instead of staying empty.
                Dim _row(5) As Object
                _row(2) = "<Ошибка>"
                _row(3) = ex.Message
                _fieldsDataTable.Rows.Add(_row)
            Finally
                cnn.Close()
            End Try
        End Using
        '   Позиционируемся на строку
        If fieldId > 0 Then
            ' After a reload the grid returns to the row whose FieldId equals fieldId, so a ticked
            ' field stays current even though the reloaded list may be in a different order.
            _fieldsBindingSource.Position _
            = _fieldsBindingSource.Find(FieldIdCol.DataPropertyName, fieldId)
        End If
    End Sub
    ''' <summary> Поиск схемы в списке по коду, при неудачном поиске возвращается Nothing </summary>
    Private Function SearchExchangeSchemaById(ByVal id As Long) As MarketExportSchema
        ' Schemas are matched by Id, not by reference, because LoadSchemas replaces the list with
        ' newly built objects.
        If Me.ExchangeSchemasListBox.Items.Count = 0 Then Return Nothing
        For Each schema As MarketExportSchema In Me.ExchangeSchemasListBox.Items
            If schema.Id = id Then Return schema
        Next
        Return Nothing
    End Function
    ''' <summary> Вызов процедуры восстановления фильтра настраиваемого отчета </summary>
    Private Function Настраиваемый_отчет_восстановление_фильтра(ByVal cnn As SqlConnection, ByVal spid As Integer) As Boolean
        Dim errorMessage As String = Nothing
        ' The restore and write wrappers share one rule: a failure shows the helper's error text
        ' and returns False so the filter workflow stops.
        If Not Db.MarketDbUtils.Настраиваемый_отчет_восстановление_фильтра(cnn, spid, _exportSchema.ReportId, errorMessage) Then
            MsgBox("Не удается восстановить фильтр отчета" & vbCrLf & errorMessage, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function
    ''' <summary> Вызов процедуры записи фильтра настраиваемого отчета </summary>
    Private Function Настраиваемый_отчет_запись_фильтра(ByVal cnn As SqlConnection, ByVal spid As Integer) As Boolean
        Dim errorMessage As String = Nothing
        If Not Db.MarketDbUtils.Настраиваемый_отчет_запись_фильтра(cnn, spid, _exportSchema.ReportId, errorMessage) Then
            MsgBox("Не удается записать фильтр отчета" & vbCrLf & errorMessage, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function
    '   обновление пути к шаблону
    Private Sub UpdateTemplateFilePath()
        ' Writes only when the text differs from the stored path; for VB string comparison a
        ' Nothing path equals an empty box, so that case writes nothing.
        If _exportSchema.TemplateFilePath <> TemplateFilePathTextBox.Text Then
            Using cnn As New SqlConnection(CONF.ServiceConnectionString)
                cnn.Open()
                Try
                    Db.MarketDbUtils.UpdateExportSchemeTemplateFilePath(cnn, _exportSchema.Id, TemplateFilePathTextBox.Text)
                    ' The in-memory path and the change flag are updated only after the database
                    ' call succeeds; on an exception both stay as they were.
                    _exportSchema.TemplateFilePath = TemplateFilePathTextBox.Text
                    _listChanged = True
                Catch ex As Exception
                    MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
                Finally
                    cnn.Close()
                End Try
            End Using
        End If
    End Sub
    Private Sub UpdateExportPath()
        ' Example: with a stored path set and the box showing the placeholder, the second test
        ' passes and NULL is written; with no stored path and the placeholder shown, nothing is
        ' written.
        If _exportSchema.ExportPath <> ExportPathTextBox.Text AndAlso _
            Not (ExportPathTextBox.Text = NullExportPath And String.IsNullOrEmpty(_exportSchema.ExportPath)) Then
            Dim exportPath As String = Nothing
            If ExportPathTextBox.Text <> NullExportPath Then
                exportPath = ExportPathTextBox.Text
            End If
            Using cnn As New SqlConnection(CONF.ServiceConnectionString)
                cnn.Open()
                Try
                    Using cmd As SqlCommand = cnn.CreateCommand()
                        If exportPath Is Nothing Then
                            ' A NULL path needs the literal NULL in the statement; a real path is
                            ' passed as a parameter.
                            cmd.CommandText = "UPDATE [Схемы экспорта] SET [Путь]=NULL WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id)
                        Else
                            cmd.CommandText = "UPDATE [Схемы экспорта] SET [Путь]=@path WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id)
                            cmd.Parameters.AddWithValue("@path", exportPath)
                        End If
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                    End Using
                    _exportSchema.ExportPath = exportPath
                    _listChanged = True
                Catch ex As Exception
                    MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
                Finally
                    cnn.Close()
                End Try
            End Using
        End If
    End Sub
    ''' <summary> Перечитывание списка действий </summary>
    Private Sub RequeryActionItems()
        ' Clearing first keeps items from the previous schema or action type out of the list when
        ' the new type needs none.
        Me.ActionItemIdComboBox.Items.Clear()
        Me.ActionItemIdComboBox.Enabled = (Me.ActionTypeComboBox.SelectedIndex = 1)
        ' Only action type index 1 has a list of items; for any other index the combo stays empty
        ' and disabled.
        If Me.ActionTypeComboBox.SelectedIndex <> 1 Then Return
        Using cnn As SqlConnection = New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd As SqlCommand = cnn.CreateCommand()
                    cmd.CommandText = "RS_Список_настраиваемых_отчетов_пользователя"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@Справочник", SqlDbType.VarChar, 100).Value = Me.PriceListFormName
                    '   Место загрузки в цикле 
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        '   Загрузка данных
                        While reader.Read()
                            ' Each item carries the report code as its Id and shows text like
                            ' "Настройка[Пользователь]" built from the two reader columns.
                            Me.ActionItemIdComboBox.Items.Add( _
                                New StringWithId( _
                                    CInt(reader("Код отчета")), _
                                    String.Format("{0}[{1}]", reader("Настройка"), reader("Пользователь"))))
                        End While
                        reader.Close()
                    End Using
                End Using
            Catch ex As Exception
                ' A failed load leaves a single item with Id 0, so a later selection can store 0
                ' as the action item.
                Me.ActionItemIdComboBox.Items.Add(New StringWithId(0, "Ошибка"))
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> Обновление свойств схемы </summary>
    ''' <param name="propertyName">Имя свойства</param>
    ''' <param name="value">Значение</param>
    Private Function UpdateExportSchemaProperty(ByVal propertyName As String, ByVal value As Object) As Boolean
        ' Finds the schema property by name and reads the database column name from its
        ' SqlColumnAttribute; a missing property or attribute returns False without writing
        ' anything.
        For Each field As PropertyInfo In _exportSchema.GetType.GetProperties()
            If field.Name = propertyName Then
                Dim sqlAttr As SqlColumnAttribute = Attribute.GetCustomAttribute(field, GetType(SqlColumnAttribute))
                If sqlAttr Is Nothing Then Return False
                Dim strVal As String
                If value Is Nothing Then
                    strVal = "NULL"
                Else
                    strVal = value.ToString()
                End If
                ' The value is put into the statement as text without quotes, for example
                ' ActionType 1 gives "SET [column]=1" and Nothing gives "SET [column]=NULL", so
                ' only numeric or null values fit this path.
                Dim rowCnt As Integer = ExecuteNonQuerySql( _
                    "UPDATE [Схемы экспорта] SET [" & sqlAttr.Name & "]=" & strVal & _
                    " WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id))
                If rowCnt < 1 Then Return False
                ' The object is updated only when at least one row was changed, so a schema Id
                ' missing from the table leaves the in-memory value as it was and returns False.
                field.SetValue(_exportSchema, value, Nothing)
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary> Кнопка добавления сзхемы </summary>
    Private Sub AddSchemaButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles AddSchemaButton.Click
        '   Название новой схемы
        Dim newName As String = InputBox("Введите наименование новой схемы экспорта", , ReportFormName)
        ' InputBox returns an empty string when cancelled, so Cancel and a blank name both stop
        ' here.
        If String.IsNullOrEmpty(newName) Then Return
        '   Создание новой схемы
        Dim id As Long = _
            ExecuteNonQuerySp( _
                "Экспорт_Создать_схему_экспорта_XML", _
                New SqlParameter("@newName", newName))
        ' The procedure's result is read as the new schema Id; anything below 1 is treated as
        ' failure.
        If id < 1 Then
            MsgBox("Ошибка создания схемы экспорта")
            Return
        End If
        _listChanged = True
        '   присвоим новый список схем
        LoadSchemas(id)
    End Sub
    ''' <summary> При выборе интервала </summary>
    Private Sub dateIntervalComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles dateIntervalComboBox.SelectedIndexChanged
        ' Besides the focus check, the handler needs a shown schema with a report, because the
        ' interval is stored on the custom report row, not on the schema.
        If sender IsNot dateIntervalComboBox OrElse Not CType(sender, ComboBox).Focused _
            OrElse _exportSchema Is Nothing OrElse _exportSchema.ReportId < 1 _
        Then Return
        Dim intervalValue As Object
        ' No selection writes DBNull, which clears the report's date interval.
        If dateIntervalComboBox.SelectedIndex < 0 Then
            intervalValue = DBNull.Value
        Else
            intervalValue = dateIntervalComboBox.SelectedItem.ToString
        End If
        '   Запись в базу
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd As SqlCommand = cnn.CreateCommand()
                    cmd.CommandText = "UPDATE [Настраиваемые отчеты] SET [Интервал дат]=@interval WHERE [Код отчета]=" & CStr(_exportSchema.ReportId)
                    cmd.Parameters.AddWithValue("@interval", intervalValue)
                    cmd.CommandType = CommandType.Text
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> выбор кодировки </summary>
    Private Sub encodingsComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles EncodingComboBox.SelectedIndexChanged
        ' The focus check skips the SelectedValue set by Переход_на_запись, so showing a schema
        ' does not write its encoding back.
        If sender IsNot EncodingComboBox OrElse Not CType(sender, ComboBox).Focused _
            OrElse _exportSchema Is Nothing _
        Then Return
        Dim homeregion As Integer
        ' A negative value falls back to 1251; any other value is the number from the encodings
        ' dictionary.
        If EncodingComboBox.SelectedValue < 0 Then
            homeregion = 1251
        Else
            homeregion = EncodingComboBox.SelectedValue
        End If
        '   Если не изменилась, то отходим
        If homeregion = _exportSchema.Encoding Then Return
        '   Запись в базу
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd As SqlCommand = cnn.CreateCommand()
                    ' The encoding is an integer taken from the dictionary, so it is written
                    ' inline instead of as a parameter.
                    cmd.CommandText = "UPDATE [Схемы экспорта] SET [Кодировка]=" & CStr(homeregion) & " WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id)
                    cmd.CommandType = CommandType.Text
                    cmd.ExecuteNonQuery()
                End Using
                _exportSchema.Encoding = homeregion
            Catch ex As Exception
                MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> Выбор разделителя </summary>
    Private Sub DecimalSeparatorComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles DecimalSeparatorComboBox.SelectedIndexChanged
        ' Only user changes are saved; when the typed or chosen text equals the stored separator
        ' nothing is written.
        If Not CType(sender, ComboBox).Focused Then Return
        Dim decSeparator As String = DecimalSeparatorComboBox.Text.ToString
        If decSeparator = _exportSchema.DecimalSeparator Then Return
        '   Запись в базу
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd As SqlCommand = cnn.CreateCommand()
                    cmd.CommandText = "UPDATE [Схемы экспорта] SET [Разделитель дроби]=@separator WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id)
                    cmd.Parameters.AddWithValue("@separator", decSeparator)
                    cmd.CommandType = CommandType.Text
                    cmd.ExecuteNonQuery()
                End Using
                _exportSchema.DecimalSeparator = decSeparator
            Catch ex As Exception
                MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> Выбор формата даты </summary>
    Private Sub DateFormatComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles DateFormatComboBox.SelectedIndexChanged
        ' Same pattern as the separator: focus check, compare with the schema, parameterised
        ' UPDATE, then mirror into the object.
        If Not CType(sender, ComboBox).Focused Then Return
        Dim dateFormat As String = DateFormatComboBox.Text.ToString
        If dateFormat = _exportSchema.DateFormat Then Return
        '   Запись в базу
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd As SqlCommand = cnn.CreateCommand()
                    cmd.CommandText = "UPDATE [Схемы экспорта] SET [Формат_даты]=@dateFormat WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id)
                    cmd.Parameters.AddWithValue("@dateFormat", dateFormat)
                    cmd.CommandType = CommandType.Text
                    cmd.ExecuteNonQuery()
                End Using
                _exportSchema.DateFormat = dateFormat
            Catch ex As Exception
                MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> Выбор статуса </summary>
    Private Sub StatusComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles StatusComboBox.SelectedIndexChanged
        ' StatusComboBox events also reach ActionTypeComboBox_SelectedIndexChanged, but that
        ' handler's sender check ignores them, so only this handler stores the status.
        If sender IsNot StatusComboBox OrElse Not CType(sender, ComboBox).Focused Then Return
        Dim status As String = StatusComboBox.Text.ToString
        If status = _exportSchema.ExportedStatus Then Return
        '   Запись в базу
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd As SqlCommand = cnn.CreateCommand()
                    cmd.CommandText = "UPDATE [Схемы экспорта] SET [Проставить_статус]=@status WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id)
                    cmd.Parameters.AddWithValue("@status", status)
                    cmd.CommandType = CommandType.Text
                    cmd.ExecuteNonQuery()
                End Using
                _exportSchema.ExportedStatus = status
            Catch ex As Exception
                MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub
    ''' <summary> Выбор схемы </summary>
    Private Sub ExchangeSchemasListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ExchangeSchemasListBox.SelectedIndexChanged
        Try
            ' Takes the clicked item as the current schema and calls Переход_на_запись without an
            ' argument, so it only refreshes the controls and does not set the list selection
            ' again.
            _exportSchema = CType(ExchangeSchemasListBox.SelectedItem, MarketExportSchema)
            Переход_на_запись()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Sub
    ''' <summary> Выбор состояния галки в таблице </summary>
    Private Sub FieldsDataGrid_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles FieldsDataGrid.CellContentClick
        ' Reacts only to clicks on the tick column and not on the header row (RowIndex -1).
        If e.ColumnIndex <> Me._selectedColIndex Or e.RowIndex < 0 Then Return
        ' A ticked check box cell keeps its value in edit mode until the cell is left; committing
        ' here makes CellValueChanged fire at once, so each click adds or removes the field
        ' immediately.
        FieldsDataGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub
    ''' <summary>  Изменение значения в табличной части после применения </summary>
    Private Sub FieldsDataGrid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) _
        Handles FieldsDataGrid.CellValueChanged
        '   не инициализиван элемент
        If _exportSchema Is Nothing OrElse _exportSchema.ReportId < 1 Then Return
        '   не та колонка
        If e.ColumnIndex <> Me._selectedColIndex Or e.RowIndex < 0 Then Return
        '   Значения реквизитов в строке
        Dim _selected As Boolean = CBool(FieldsDataGrid.Item(_selectedColIndex, e.RowIndex).Value)
        ' The report code comes from the schema, and the field code and record code from the
        ' hidden columns of the same row; both are passed to the add or remove procedure.
        Dim _reportId As Integer = _exportSchema.ReportId
        Dim _fieldId As Integer = CInt(FieldsDataGrid.Item(_fieldIdColIndex, e.RowIndex).Value)
        Dim _auxId As Integer = CInt(FieldsDataGrid.Item(_auxIdColIndex, e.RowIndex).Value)
        '   Имя процедуры добавления/удаления
        Dim _spName As String
        ' The new tick value picks the procedure: ticked adds the field to the report, unticked
        ' removes it.
        If _selected Then
            _spName = "Настраиваемый_отчет_Добавить_поле"
        Else
            _spName = "Настраиваемый_отчет_Удалить_поле"
        End If
        '   Выполнение операции
        Dim _result As Long = _
            ExecuteNonQuerySp( _
                _spName _
                , New SqlParameter("@Код_отчета", _reportId) _
                , New SqlParameter("@Код_поля", _fieldId) _
                , New SqlParameter("@Код_записи_в_таблице", _auxId) _
            )
        ' A negative result is treated as failure; otherwise the grid is reloaded from the
        ' database and returns to the same field, e.g. ticking field 17 reloads and makes FieldId
        ' 17 current.
        If _result < 0 Then
            MsgBox("Ошибка при добавлении поля в отчет", MsgBoxStyle.Exclamation)
        Else
            '   Переходим на новую строку и сортируемся
            Me.RequeryFields(_fieldId)
        End If
    End Sub
    ''' <summary> Обеспечение номреров строк при работе с клавиатуры </summary>
    Private Sub FieldsDataGrid_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles FieldsDataGrid.KeyUp
        ' Home and End move the BindingSource position so the current record follows the grid's
        ' jump to the first or last row.
        Select Case e.KeyCode
            Case Keys.Home
                '   Переход в начало
                _fieldsBindingSource.MoveFirst()
            Case Keys.End
                '   Переход в конец
                _fieldsBindingSource.MoveLast()
        End Select
    End Sub
    ''' <summary> Работа с фильтром </summary>
    Private Sub FilterEditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles FilterEditButton.Click
        ' The connection is opened inside the Try so a failure to connect is reported as a filter
        ' error instead of escaping the click handler.
        Using cnn As New SqlConnection(CONF.ServiceConnectionString)
            Try
                cnn.Open()
                '   spid
                Dim spid As Integer
                Try
                    ' If the connection's spid cannot be read, a number derived from the form's
                    ' window handle is used as the key instead.
                    spid = ConnectionSpid(cnn)
                Catch
                    spid = CInt(Me.Handle) * 2
                End Try
                '   Восстановление фильтра
                If Not Настраиваемый_отчет_восстановление_фильтра(cnn, spid) Then
                    Return
                End If
                Using New WaitCursor(Me)
                    ' Order matters: the stored filter is restored under this spid first, the
                    ' filter dialog then works on that same connection and spid, and the result is
                    ' written back to the report after the dialog closes.
                    Using filterForm As New Market_lib.Работа_с_фильтром(Me, cnn, spid, True)
                        filterForm.myfilter.Наименование_формы = ReportFormName
                        filterForm.myfilter.spid = spid
                        filterForm.ShowDialog(Me)
                        '   запишем фильтр отчета
                        If Not Настраиваемый_отчет_запись_фильтра(cnn, spid) Then
                            Return
                        End If
                    End Using
                End Using
            Catch ex As Exception
                MsgBox("Ошибка при работе с фильтром" + vbCrLf + ex.ToString)
            Finally
                '   закроемся
                Try
                    ' Close and Dispose errors are swallowed so they cannot replace a message
                    ' already shown for the real failure.
                    cnn.Close()
                    cnn.Dispose()
                Catch
                End Try
            End Try
        End Using
    End Sub
    ''' <summary> Показ стуктуры </summary>
    Private Sub StructureEditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles StructureEditButton.Click
        ' The structure button shows only this notice; it is enabled for every schema type except
        ' the first.
        MsgBox("Для редактирования схемы временно используется отдельное приложение.", MsgBoxStyle.Information)
    End Sub
    ''' <summary> проверка наличия полей в конструкторе </summary>
    Private Sub CheckStructureFieldsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles CheckStructureFieldsButton.Click
        ' Asks for confirmation, then runs the procedure for this schema Id and reloads the grid
        ' so the fields it marked show as ticked.
        If MsgBox("Проставить поля используемые в схеме в конструктор?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Return
        '   Выполнение операции проставки полей
        If ExecuteNonQuerySp( _
                "XML_Структуры_Проставить_поля_в_документном_отчете" _
                , New SqlParameter("@Код_Схемы", _exportSchema.Id) _
            ) < 0 _
        Then
            MsgBox("Ошибка простановке полей в отчете.", MsgBoxStyle.Exclamation)
            Return
        Else
            '   Перечитываем поля
            RequeryFields()
        End If
    End Sub
    ''' <summary> выход из поля шаблона </summary>
    Private Sub TemplateFilePathTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles TemplateFilePathTextBox.Leave, ExportPathTextBox.Leave
        ' Both path boxes share this handler; the sender picks which path is saved when focus
        ' leaves the box.
        If sender Is ExportPathTextBox Then UpdateExportPath() Else UpdateTemplateFilePath()
    End Sub
    ''' <summary> Выбьор поля вид схемы </summary>
    Private Sub SchemaTypeComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles SchemaTypeComboBox.SelectionChangeCommitted
        '   Вид схемы
        Dim newVal As String = SchemaTypeComboBox.SelectedItem.ToString
        ' SelectionChangeCommitted fires only on a user choice, so setting SelectedIndex in
        ' Переход_на_запись does not reach this handler.
        Select Case newVal
            ' Switching to either of these types is refused and the combo is put back to the
            ' schema's current type text.
            Case MarketExportSchemaType.DocsToExcel.ToString, MarketExportSchemaType.ReportsToExcel.ToString
                MessageBox.Show("Экспорт в Excel и DBF создается только в Маркете.")
                '   Нельзя переходить на такой вид схемы из XML
                SchemaTypeComboBox.SelectedItem = _exportSchema.ExportSchemaTypeStr
                Return
            Case MarketExportSchemaType.DocumentsToXml.ToString, MarketExportSchemaType.DocumentsToTms.ToString, MarketExportSchemaType.RoutesToTMS.ToString
                ' For these types the enum name is stored in the schema row, and LoadSchemas
                ' reloads the list and reselects this schema by Id so the form shows the reloaded
                ' object with the new type.
                If _exportSchema Is Nothing Then Return
                Using cnn As New SqlConnection(CONF.ServiceConnectionString)
                    cnn.Open()
                    Try
                        '   Запись в базу
                        Using cmd As SqlCommand = cnn.CreateCommand()
                            cmd.CommandText = "UPDATE [Схемы экспорта] SET [Вид схемы экспорта]=@schemaType WHERE [Код схемы экспорта]=" & CStr(_exportSchema.Id)
                            cmd.Parameters.AddWithValue("@schemaType", newVal)
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        End Using
                        '   присвоим новый список схем
                        LoadSchemas(_exportSchema.Id)
                    Catch ex As Exception
                        MsgBox("Ошибка:" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
                    Finally
                        cnn.Close()
                    End Try
                End Using
        End Select
    End Sub
    ''' <summary> Нажатие на кнопку шаблона </summary>
    Private Sub TemplatePathBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles TemplatePathBrowseButton.Click
        ' An editable template box means a file is chosen; a read-only one means a folder is
        ' chosen; in both cases the choice is saved at once through UpdateTemplateFilePath.
        If Not TemplateFilePathTextBox.ReadOnly Then
            openFileDialog1.InitialDirectory = Path.GetDirectoryName(_exportSchema.TemplateFilePath)
            '   Диалогоый выбор файла
            If openFileDialog1.ShowDialog = DialogResult.OK Then
                '   Замена шаблона
                TemplateFilePathTextBox.Text = openFileDialog1.FileName
                UpdateTemplateFilePath()
            End If
        Else
            ' The folder dialog starts in the folder that holds the current template path.
            folderBrowserDialog1.SelectedPath = Path.GetDirectoryName(_exportSchema.TemplateFilePath)
            '   Диалогоый выбор директории
            If folderBrowserDialog1.ShowDialog = DialogResult.OK Then
                '   Замена шаблона
                TemplateFilePathTextBox.Text = folderBrowserDialog1.SelectedPath
                UpdateTemplateFilePath()
            End If
        End If
    End Sub
    Private Sub ExportPathBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportPathBrowseButton.Click
        ' With no stored export path the dialog starts next to the template; otherwise it starts
        ' in the stored export folder.
        If String.IsNullOrEmpty(_exportSchema.ExportPath) Then
            folderBrowserDialog1.SelectedPath = Path.GetDirectoryName(_exportSchema.TemplateFilePath)
        Else
            folderBrowserDialog1.SelectedPath = _exportSchema.ExportPath
        End If
        '   Диалогоый выбор директории
        If folderBrowserDialog1.ShowDialog = DialogResult.OK Then
            '   Замена пути экспорта
            ExportPathTextBox.Text = folderBrowserDialog1.SelectedPath
            UpdateExportPath()
        End If
    End Sub
    ''' <summary> изменение типа действия </summary>
    Private Sub ActionTypeComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ActionTypeComboBox.SelectedIndexChanged, StatusComboBox.SelectedIndexChanged
        ' The sender check makes StatusComboBox events that also reach this handler return here;
        ' only a focused change of the action type continues.
        If sender IsNot ActionTypeComboBox OrElse Not CType(sender, ComboBox).Focused OrElse _exportSchema Is Nothing Then Return
        '   Новое значение
        Dim processType As Integer? = Me.ActionTypeComboBox.SelectedIndex
        '   Если не изменилось, то отходим
        If processType = _exportSchema.ActionType Then Return
        ' The action item list is rebuilt before saving so the item combo matches the new type; if
        ' the stored ActionType is Nothing, the comparison above yields Nothing, which If treats
        ' as False, so the write goes ahead.
        RequeryActionItems()
        If Not UpdateExportSchemaProperty("ActionType", processType) Then
            MsgBox("Ошибка записи")
        End If
    End Sub
    ''' <summary> изменение действия </summary>
    Private Sub ActionItemIdComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ActionItemIdComboBox.SelectedIndexChanged
        ' The chosen item's Id is saved as ActionItemId only when it differs from the stored one;
        ' a write failure shows a message and keeps the old value in the object.
        If sender IsNot ActionItemIdComboBox OrElse Not CType(sender, ComboBox).Focused _
            OrElse _exportSchema Is Nothing _
        Then Return
        '   Новое значение
        Dim processId As Integer? = CType(Me.ActionItemIdComboBox.SelectedItem, StringWithId).Id
        '   Если изменилось, то перезаписываем
        If processId = _exportSchema.ActionItemId Then Return
        If Not UpdateExportSchemaProperty("ActionItemId", processId) Then
            MsgBox("Ошибка записи")
        End If
    End Sub
    ''' <summary> очистка пути экспорта </summary>
    Private Sub ExportPathClearButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExportPathClearButton.Click
        ' Putting the placeholder in the box and saving stores NULL, so the path from the template
        ' is used again.
        ExportPathTextBox.Text = NullExportPath
        UpdateExportPath()
    End Sub
End Class
