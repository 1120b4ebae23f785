' Shows a modal dialog that creates or edits one import or export schedule, pairing a timing
' schedule with a linked import or export schema. The constructors seed the schedule control and
' the schema combo box while change tracking is suspended. The event handlers then record user
' edits in _haveChanges. On OK, ValidateSchema checks the chosen schema's template file type and
' row numbers before the schedule object is updated and, for a new schedule, added to its parent
' schema.
Imports GaldaTix.Utils
Imports System.Text
Imports GaldaTix.Utils.MarketExchange
Imports System.IO

Public Class MarketExchangeScheduleForm
    ''' <summary>
    ''' True only while a constructor runs, so the handlers below ignore events raised by the
    ''' initial filling of the controls.
    ''' </summary>
    Private ReadOnly _inControlUpdate As Boolean
    Dim _haveChanges As Boolean = False
    Private ReadOnly _isImport As Boolean
    Private ReadOnly _isNew As Boolean = False
    Private ReadOnly _exchangeSchema As MarketExchangeSchema
    Private _exchangeSchedule As MarketExchangeSchedule
    ''' <summary>
    ''' Default timing for new import schedules: period ScheduleTime(5), zero begin and end, every
    ''' day.
    ''' </summary>
    Private Shared ReadOnly DefaultImportSchedule As New Schedule(New ScheduleTime(5), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay)
    ''' <summary>
    ''' Export default differs only in its period, ScheduleTime(360).
    ''' </summary>
    Private Shared ReadOnly DefaultExportSchedule As New Schedule(New ScheduleTime(6 * 60), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay)

    ''' <summary>
    ''' Creates a schedule bound to exchangeSchema; it is handed to that schema in okButton_Click
    ''' only if the user confirms.
    ''' </summary>
    Sub New(ByVal exchangeSchema As MarketExchangeSchema, ByVal isImport As Boolean)
        _inControlUpdate = True
        _isNew = True
        _isImport = isImport
        Me._exchangeSchema = exchangeSchema
        ' IIf evaluates both defaults and returns Object, so the result is cast back to Schedule.
        Me._exchangeSchedule = New MarketExchangeSchedule(exchangeSchema.Id, isImport, CType(IIf(isImport, DefaultImportSchedule, DefaultExportSchedule), Schedule))
        InitializeComponent()
        Initialize()
        _inControlUpdate = False
    End Sub

    ''' <summary>
    ''' Edits an existing schedule in place; _exchangeSchema stays unset because only the
    ''' new-schedule path uses it.
    ''' </summary>
    Sub New(ByVal exchangeSchedule As MarketExchangeSchedule)
        _inControlUpdate = True
        _isNew = False
        _isImport = exchangeSchedule.IsImportSchema
        Me._exchangeSchedule = exchangeSchedule
        InitializeComponent()
        Initialize()
        _inControlUpdate = False
    End Sub

    Private Sub Initialize()
        If _isNew Then
            exchangeScheduleControl.Schedule = Me._exchangeSchedule.Schedule
        Else
            Dim temp As Schedule = Me._exchangeSchedule.Schedule
            ' The control gets a new Schedule built from the stored one's parts, so the stored
            ' object stays a separate instance for the Equals check in scheduleControl_Validated.
            Dim initialSchedule As New Schedule(New ScheduleTime(temp.Period.Hour, temp.Period.Minute), temp.Begin, temp.End, temp.DayOfWeek, temp.DayOfMonth)
            exchangeScheduleControl.Schedule = initialSchedule
        End If
        LoadSchemas()
        ' With no linked id (zero or less), the combo keeps whatever item data binding selected.
        If Me._exchangeSchedule.LinkedSchemaId > 0 Then
            exchangeSchemaComboBox.SelectedItem = Me._exchangeSchedule.LinkedSchema
        End If

        ' Only import mode changes the captions; export mode keeps the designer's text.
        If _isImport Then
            Me.Text = "Расписание импорта"
            exchangeSchemaLabel.Text = "Схема импорта"
            exchangeScheduleLabel.Text = "Расписание импорта"
        End If
    End Sub

    ''' <summary>
    ''' Rebinds the combo to a fresh list from the service database; called at start-up and after
    ''' the schema editor changes the list.
    ''' </summary>
    Private Sub LoadSchemas()
        If _isImport Then
            exchangeSchemaComboBox.DataSource = MarketImportSchema.SelectAll(Conf.ServiceConnectionString)
        Else
            exchangeSchemaComboBox.DataSource = MarketExportSchema.SelectAll(Conf.ServiceConnectionString)
        End If
    End Sub

    ''' <summary>
    ''' Returns False after showing a warning for the first rule broken, which leaves the dialog
    ''' open.
    ''' </summary>
    Private Function ValidateSchema() As Boolean
        Dim operation As String = ""

        If exchangeSchemaComboBox.SelectedIndex < 0 Then
            MessageBox.Show("Схема не выбрана", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        Dim schema As IMarketSchema = CType(exchangeSchemaComboBox.SelectedItem, IMarketSchema)
        Dim extension As String
        ' A schema without a template path gets an empty extension, which fails the format check
        ' unless the import operation is one of the four names exempted below.
        If schema.TemplateFilePath Is Nothing Then
            extension = String.Empty
        Else
            extension = Path.GetExtension(schema.TemplateFilePath).ToLower()
        End If

        If _isImport Then
            ' Export schemas carry no operation, so for them operation stays empty and only the
            ' extension decides.
            operation = CType(exchangeSchemaComboBox.SelectedItem, MarketImportSchema).Operation
        End If

        ' The four listed import operations skip the file-format check. Example: an export
        ' template "Report.XLS" gives ".xls", which passes only if SupportedExtensions contains
        ' it.
        If operation <> "Veeroute Статусы Документов" AndAlso _
           operation <> "Veeroute Параметры документов по AOC" AndAlso _
           operation <> "Veeroute Территории" AndAlso _
           operation <> "Веб-сервис" AndAlso _
           System.Array.IndexOf(MarketExchangeSchema.SupportedExtensions, extension) < 0 Then
            Dim formats As New StringBuilder
            ' Builds a comma-separated list of quoted extensions for the message.
            For Each item In MarketExchangeSchema.SupportedExtensions
                If formats.Length > 0 Then
                    formats.Append(",")
                End If
                formats.Append("'" + item + "'")
            Next
            MessageBox.Show("Формат файла схемы '" & extension & "' не поддерживается." & vbCrLf & _
                            " Поддерживаемые форматы: " & formats.ToString, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Else
            If _isImport Then
                ' Import templates other than .dbf need a header row of 1 or more; an empty
                ' extension skips this rule.
                If Not String.IsNullOrEmpty(extension) And extension <> ".dbf" Then
                    If schema.HeaderRowNumber <= 0 Then
                        MessageBox.Show("Схема не подтверждена." & vbCrLf & _
                                " Номер строки заголовков полей должен быть больше 0.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                End If
            Else
                Dim exportSchema As MarketExportSchema = CType(schema, MarketExportSchema)

                ' For export to these five formats, a header row of 0 is allowed, but the data row
                ' must be 1 or more.
                If extension = ".xls" OrElse _
                    extension = ".xlsx" OrElse _
                    extension = ".xml" OrElse _
                    extension = ".csv" OrElse _
                    extension = ".txt" Then
                    If schema.HeaderRowNumber < 0 Then
                        MessageBox.Show("Схема не подтверждена." & vbCrLf & _
                                " Номер строки заголовков полей должен быть больше или равен 0.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                    If exportSchema.DataRowNumber <= 0 Then
                        MessageBox.Show("Схема не подтверждена." & vbCrLf & _
                                " Номер строки данных должен быть больше 0.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Called on every selection change; an export schema with an ExportPath shows that path with
    ''' the template on a second line.
    ''' </summary>
    Private Sub RefreshPathLabel()
        Dim schema As IMarketSchema = CType(exchangeSchemaComboBox.SelectedItem, IMarketSchema)
        If schema Is Nothing OrElse schema.TemplateFilePath Is Nothing Then
            lblFilePath.Text = "Путь:"
        Else
            lblFilePath.Text = String.Concat("Путь: ", schema.TemplateFilePath)
            If Not _isImport Then
                Dim exportSchema As MarketExportSchema = CType(schema, MarketExportSchema)
                If exportSchema IsNot Nothing AndAlso Not String.IsNullOrEmpty(exportSchema.ExportPath) Then
                    lblFilePath.Text = String.Concat("Путь: ", exportSchema.ExportPath, vbCrLf, "Шаблон: ", schema.TemplateFilePath)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The flag is set when the edited schedule differs from the stored one on validation. An
    ''' earlier change, such as another schema, is kept.
    ''' </summary>
    Private Sub scheduleControl_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exchangeScheduleControl.Validated
        If Not _inControlUpdate Then
            _haveChanges = _haveChanges OrElse Not Me._exchangeSchedule.Schedule.Equals(exchangeScheduleControl.Schedule)
        End If
    End Sub

    ''' <summary>
    ''' Also fires while the combo is rebound or filled during construction; then only the label is
    ''' refreshed.
    ''' </summary>
    Private Sub exchangeSchemaComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exchangeSchemaComboBox.SelectedIndexChanged
        RefreshPathLabel()
        If Not _inControlUpdate Then
            _haveChanges = True
        End If
    End Sub

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        ' An unchanged existing schedule closes with Cancel without validation, so the caller sees
        ' no edit.
        If Not (_isNew Or _haveChanges) Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Return
        End If
        If ValidateSchema() Then
            ' The schedule object is changed only after validation succeeds.
            Me._exchangeSchedule.LinkedSchema = CType(exchangeSchemaComboBox.SelectedItem, IMarketSchema)
            Me._exchangeSchedule.Schedule = exchangeScheduleControl.Schedule
            If _isNew Then
                ' Only new schedules are attached to the parent schema; edited ones were already
                ' there.
                _exchangeSchema.AddSchedule(Me._exchangeSchedule)
            End If
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Opens the schema editor on the current selection and then restores a sensible selection in
    ''' the combo.
    ''' </summary>
    Private Sub ExchangeSchemasButton_Click(sender As Object, e As EventArgs) Handles ExchangeSchemasButton.Click
        If _isImport Then
            Dim schema As MarketImportSchema = CType(exchangeSchemaComboBox.SelectedItem, MarketImportSchema)
            Dim exchangeImportSchemaForm As New MarketExchangeImportSchemaForm(schema)
            ' On OK, the list is reloaded if it was changed, and the schema chosen in the editor
            ' becomes selected; a resulting selection change marks the form as changed.
            If exchangeImportSchemaForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                If exchangeImportSchemaForm.SchemasListChanged Then
                    LoadSchemas()
                End If
                exchangeSchemaComboBox.SelectedItem = exchangeImportSchemaForm.SelectedSchema
                Return
            End If
            ' On cancel, the list is reloaded only if the editor changed it, and then the earlier
            ' selection is set again.
            If exchangeImportSchemaForm.SchemasListChanged Then
                LoadSchemas()

                exchangeSchemaComboBox.SelectedItem = schema
                Return
            End If
        Else
            Dim schema As MarketExportSchema = CType(exchangeSchemaComboBox.SelectedItem, MarketExportSchema)
            Dim exchangeExportSchemaForm As New MarketExchangeExportSchemaForm(schema)
            If exchangeExportSchemaForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                If exchangeExportSchemaForm.SchemasListChanged Then
                    LoadSchemas()
                End If
                exchangeSchemaComboBox.SelectedItem = exchangeExportSchemaForm.SelectedSchema
                Return
            End If
            If exchangeExportSchemaForm.SchemasListChanged Then
                LoadSchemas()

                exchangeSchemaComboBox.SelectedItem = schema
                Return
            End If
        End If
    End Sub
End Class
