' Lets the user pick a market import schema, create new ones and keep a date interval for the
' schema's linked custom report. The constructor fills the interval list, binds the schema list
' and then shows the given schema through Переход_на_запись. That method is the central path:
' selecting a list item, adding a schema and the constructor all end in it. It may create the
' linked report, reads the stored interval into the combo box, and the combo box handler writes
' user changes back. Callers read SelectedSchema and SchemasListChanged once the form closes.
Imports System.Data.SqlClient
Imports GaldaTix.Utils.MarketExchange

Public Class MarketExchangeImportSchemaForm

    ''' <summary>
    ''' Set from the list selection and by Переход_на_запись, which may replace it with a freshly
    ''' loaded copy, so it is not always the same object as the list item.
    ''' </summary>
    Private _importSchema As MarketImportSchema     'выбранный справочник
    ''' <summary>
    ''' Becomes True only after a schema is added successfully. The constructor resets it after its
    ''' own first load.
    ''' </summary>
    Private _listChanged As Boolean

    Public ReadOnly Property SelectedSchema As MarketImportSchema
        Get
            Return _importSchema
        End Get
    End Property

    Public ReadOnly Property ReportFormName As String
        Get
            Return "Импорт XML"
        End Get
    End Property

    Public ReadOnly Property SchemasListChanged As Boolean
        Get
            Return _listChanged
        End Get
    End Property

    ''' <summary>
    ''' The interval items must exist before Переход_на_запись runs so that the stored interval text
    ''' can be matched to an item.
    ''' </summary>
    Public Sub New(ByVal importSchema As MarketImportSchema)
        InitializeComponent()
        LoadDateIntervals()
        LoadSchemas()
        _listChanged = False

        Переход_на_запись(importSchema)
    End Sub

    ''' <summary>
    ''' With the default 0 the list is only rebound. A positive id selects the matching schema in
    ''' the new list.
    ''' </summary>
    Private Sub LoadSchemas(Optional ByVal selectId As Int64 = 0)
        Me.ExchangeSchemasListBox.DataSource = MarketImportSchema.SelectAll(Conf.ServiceConnectionString)

        ' If no item has that id, Nothing is passed and the currently held schema is shown
        ' instead.
        If selectId > 0 Then Переход_на_запись(SearchSchemaById(selectId))

    End Sub

    ''' <summary>
    ''' Passing Nothing redisplays the held schema. Setting SelectedItem on the list can raise
    ''' SelectedIndexChanged, which calls back into this method with Nothing.
    ''' </summary>
    Private Sub Переход_на_запись(Optional ByVal importSchema As MarketImportSchema = Nothing)
        ' Hides the optional controls first, so each schema shows only what the branches below
        ' enable.
        dateIntervalComboBox.Visible = False
        dateIntervalComboBox.Enabled = True
        FilterEditButton.Visible = False
        DescriptionLabel.Visible = False

        If importSchema IsNot Nothing Then
            Me._importSchema = importSchema
            ExchangeSchemasListBox.SelectedItem = importSchema
        Else
            importSchema = Me._importSchema
        End If


        If _importSchema IsNot Nothing Then
            SchemaNameTextBox.Text = _importSchema.Name
            SchemaTypeTextBox.Text = _importSchema.Operation

            ' A report is created only when none is linked yet and the operation matches this
            ' exact text.
            If _importSchema.ReportId = 0 And _importSchema.Operation = "Veeroute Статусы Документов" Then 'создаем отчет
                Dim parMessage As New SqlParameter("Сообщение", SqlDbType.VarChar, 300) With {.Direction = ParameterDirection.Output}

                Dim r1 = ExecuteNonQuerySp("Настраиваемый_отчет_создание_без_пользователя",
                                           New SqlParameter("@Справочник", "Схема_импорта"),
                                           New SqlParameter("@Код", _importSchema.Id),
                                           parMessage)
                ' A negative result from the procedure counts as failure, and its output message
                ' is shown. The controls stay hidden.
                If r1 < 0 Then
                    MsgBox(parMessage.Value, MsgBoxStyle.Exclamation, "Ошибка создания отчета")
                    Return
                End If
                ' Reloads the schema from the database so that the ReportId set by the procedure
                ' is seen. If the schema is gone, the method stops.
                If 0 = _importSchema.ReportId Then
                    _importSchema = MarketImportSchema.SelectById(Conf.ServiceConnectionString, _importSchema.Id)
                    If _importSchema Is Nothing Then Return

                End If
            End If

            ' The interval selector is shown only for schemas that have a linked report.
            If _importSchema.ReportId > 0 Then
                dateIntervalComboBox.Visible = True
                Using cnn = New SqlConnection(Conf.ServiceConnectionString)
                    cnn.Open()
                    Try
                        Using cmd = cnn.CreateCommand
                            cmd.CommandText = "Select [Настраиваемые отчеты].* From [Настраиваемые отчеты]  WITH (NOLOCK) Where [Код отчета]=" & _importSchema.ReportId
                            cmd.CommandType = CommandType.Text
                            Using rdr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                                If rdr.Read Then
                                    ' A NULL interval clears the selection. Any other value
                                    ' selects the item with the same text.
                                    If IsDBNull(rdr("Интервал дат")) Then
                                        dateIntervalComboBox.SelectedIndex = -1
                                    Else
                                        dateIntervalComboBox.SelectedItem = CStr(rdr("Интервал дат"))
                                    End If
                                End If
                                rdr.Close()
                            End Using

                        End Using
                    Catch ex As Exception
                        MsgBox("Ошибка получения данных о настраиваемом отчете" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
                    Finally
                        cnn.Close()
                    End Try
                End Using
            End If
            dateIntervalLabel.Visible = dateIntervalComboBox.Visible

            ' Web-service schemas show their group, with the URL taken from TemplateFilePath and
            ' the administrator. The interval is shown read-only.
            If _importSchema.Operation = "Веб-сервис" Then
                DescriptionLabel.Visible = True
                DescriptionLabel.Text = (CType(_importSchema.GroupId, MarketSchemaGroup)).ToString & vbNewLine &
                    "URL: " & _importSchema.TemplateFilePath & vbNewLine &
                    "Администратор: " & _importSchema.ApiAdministrator
                dateIntervalComboBox.Visible = True
                dateIntervalComboBox.Enabled = False
            End If


        End If

    End Sub

    ''' <summary>
    ''' Linear search over the bound items by Id. Returns Nothing for an empty list or when no item
    ''' matches.
    ''' </summary>
    Private Function SearchSchemaById(id As Long) As MarketImportSchema
        If ExchangeSchemasListBox.Items.Count = 0 Then Return Nothing
        For Each importschm As MarketImportSchema In Me.ExchangeSchemasListBox.Items
            If importschm.Id = id Then
                Return importschm

            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Adds each Наименование value returned by the procedure, in row order. On an error the
    ''' message is shown and the list keeps whatever rows were added.
    ''' </summary>
    Private Sub LoadDateIntervals()
        Using cnn = New SqlConnection(Conf.ServiceConnectionString)
            cnn.Open()
            Try
                Using cmd = cnn.CreateCommand
                    cmd.CommandText = "exec RS_Список_месяцев 12,0,1"
                    cmd.CommandType = CommandType.Text
                    Using rdr = cmd.ExecuteReader
                        While rdr.Read
                            dateIntervalComboBox.Items.Add(CStr(rdr("Наименование")))
                        End While
                        rdr.Close()
                    End Using
                End Using
            Catch ex As Exception
                MsgBox("Ошибка загрузки интервалов дат" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)

            Finally
                cnn.Close()
            End Try
        End Using
    End Sub

    Private Function Настраиваемый_отчет_восстановление_фильтра(cnn As SqlConnection, spid As Integer) As Boolean

        Return True
    End Function

    Private Function Настраиваемый_отчет_запись_фильтра(cnn As SqlConnection, spid As Integer) As Boolean


        Return True
    End Function

    ''' <summary>
    ''' The operation is picked from three fixed values and offered as the default name. Cancelling
    ''' either prompt, or entering an empty name, stops without changes.
    ''' </summary>
    Private Sub AddSchemaButton_Click(sender As Object, e As EventArgs) Handles AddSchemaButton.Click
        Dim newName = SelectorForm.ChooseBySelectorForm(New List(Of Object) From {"Veeroute Статусы Документов", "Veeroute Параметры документов по AOC", "Veeroute Территории"})
        If newName Is Nothing Then Return
        Dim schemaName = InputBox("Введите наименование новой схемы импорта", , newName.ToString)
        If String.IsNullOrEmpty(schemaName) Then Return
        ' The parameter sends the chosen operation in and brings the error text back out.
        Dim parMessage As New SqlParameter("@Сообщение", newName)
        parMessage.Direction = ParameterDirection.InputOutput
        Dim r As Long = ExecuteNonQuerySp("Новая_запись", New SqlParameter("@Справочник", "Схемы импорта"),
                                          New SqlParameter("@Наименование", schemaName),
                                          parMessage)
        ' Results below 1 mean failure. Otherwise the result is used as the new record's id, which
        ' is reselected after reloading.
        If r < 1 Then
            MsgBox("Ошибка создания схемы импорта:" & parMessage.Value)
        Else
            _listChanged = True

            LoadSchemas(r)

        End If

    End Sub

    Private Sub ExchangeSchemasListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ExchangeSchemasListBox.SelectedIndexChanged
        Try
            ' With no selection this is Nothing, and Переход_на_запись then shows nothing new.
            _importSchema = CType(ExchangeSchemasListBox.SelectedItem, MarketImportSchema)
            Переход_на_запись(Nothing)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub dateIntervalComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dateIntervalComboBox.SelectedIndexChanged
        ' Only a focused, user-driven change is saved, so values set in code by Переход_на_запись
        ' are not written back.
        If sender Is dateIntervalComboBox AndAlso CType(sender, ComboBox).Focused Then
            If _importSchema IsNot Nothing AndAlso _importSchema.ReportId >= 1 Then
                Dim s As Object
                ' No selection stores NULL, which matches how the read path treats NULL.
                If dateIntervalComboBox.SelectedIndex < 0 Then
                    s = DBNull.Value
                Else
                    s = dateIntervalComboBox.SelectedItem.ToString
                End If
                Using cnn = New SqlConnection(Conf.ServiceConnectionString)
                    cnn.Open()
                    Try
                        Using cmd = cnn.CreateCommand
                            cmd.CommandText = "UPDATE [Настраиваемые отчеты] SET [Интервал дат]=@interval WHERE [Код отчета]=" & _importSchema.ReportId
                            cmd.CommandType = CommandType.Text
                            cmd.Parameters.AddWithValue("@interval", s)
                            cmd.ExecuteNonQuery()

                        End Using
                    Catch ex As Exception
                        MsgBox("Ошибка:" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
                    Finally
                        cnn.Close()
                    End Try
                End Using


            End If
        End If

    End Sub

End Class
