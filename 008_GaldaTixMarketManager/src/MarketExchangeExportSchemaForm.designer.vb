<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MarketExchangeExportSchemaForm
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.AddSchemaButton = New System.Windows.Forms.Button()
        Me.DeleteSchemaButton = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.ExchangeSchemasListBox = New System.Windows.Forms.ListBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.DateFormatComboBox = New System.Windows.Forms.ComboBox()
        Me.ActionItemIdComboBox = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.actionLabel = New System.Windows.Forms.Label()
        Me.StatusComboBox = New System.Windows.Forms.ComboBox()
        Me.ActionTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.ExportPathClearButton = New System.Windows.Forms.Button()
        Me.ExportPathBrowseButton = New System.Windows.Forms.Button()
        Me.TemplatePathBrowseButton = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.DecimalSeparatorComboBox = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.EncodingComboBox = New System.Windows.Forms.ComboBox()
        Me.CheckStructureFieldsButton = New System.Windows.Forms.Button()
        Me.dateIntervalLabel = New System.Windows.Forms.Label()
        Me.ExportPathLabel = New System.Windows.Forms.Label()
        Me.dateIntervalComboBox = New System.Windows.Forms.ComboBox()
        Me.ExportPathTextBox = New System.Windows.Forms.TextBox()
        Me.TemplatePathLabel = New System.Windows.Forms.Label()
        Me.TemplateFilePathTextBox = New System.Windows.Forms.TextBox()
        Me.fieldsGridLabel = New System.Windows.Forms.Label()
        Me.FieldsDataGrid = New System.Windows.Forms.DataGridView()
        Me.OrderCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SelectedCol = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.NameCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TableCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AuxIdCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldIdCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StructureEditButton = New System.Windows.Forms.Button()
        Me.FilterEditButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SchemaTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SchemaNameTextBox = New System.Windows.Forms.TextBox()
        Me.folderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.openFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.FieldsDataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AddSchemaButton
        '
        Me.AddSchemaButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AddSchemaButton.Location = New System.Drawing.Point(161, 624)
        Me.AddSchemaButton.Name = "AddSchemaButton"
        Me.AddSchemaButton.Size = New System.Drawing.Size(154, 23)
        Me.AddSchemaButton.TabIndex = 1
        Me.AddSchemaButton.Text = "Добавить схему экспорта"
        Me.AddSchemaButton.UseVisualStyleBackColor = True
        '
        'DeleteSchemaButton
        '
        Me.DeleteSchemaButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.DeleteSchemaButton.Enabled = False
        Me.DeleteSchemaButton.Location = New System.Drawing.Point(12, 624)
        Me.DeleteSchemaButton.Name = "DeleteSchemaButton"
        Me.DeleteSchemaButton.Size = New System.Drawing.Size(75, 23)
        Me.DeleteSchemaButton.TabIndex = 4
        Me.DeleteSchemaButton.Text = "Удалить"
        Me.DeleteSchemaButton.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(643, 624)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 29
        Me.Button1.Text = "Выбрать"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 12)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ExchangeSchemasListBox)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label6)
        Me.SplitContainer1.Panel2.Controls.Add(Me.DateFormatComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ActionItemIdComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label7)
        Me.SplitContainer1.Panel2.Controls.Add(Me.actionLabel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.StatusComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ActionTypeComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ExportPathClearButton)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ExportPathBrowseButton)
        Me.SplitContainer1.Panel2.Controls.Add(Me.TemplatePathBrowseButton)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label4)
        Me.SplitContainer1.Panel2.Controls.Add(Me.DecimalSeparatorComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label3)
        Me.SplitContainer1.Panel2.Controls.Add(Me.EncodingComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.CheckStructureFieldsButton)
        Me.SplitContainer1.Panel2.Controls.Add(Me.dateIntervalLabel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ExportPathLabel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.dateIntervalComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.ExportPathTextBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.TemplatePathLabel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.TemplateFilePathTextBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.fieldsGridLabel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.FieldsDataGrid)
        Me.SplitContainer1.Panel2.Controls.Add(Me.StructureEditButton)
        Me.SplitContainer1.Panel2.Controls.Add(Me.FilterEditButton)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.SchemaTypeComboBox)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.SchemaNameTextBox)
        Me.SplitContainer1.Size = New System.Drawing.Size(706, 606)
        Me.SplitContainer1.SplitterDistance = 368
        Me.SplitContainer1.SplitterWidth = 6
        Me.SplitContainer1.TabIndex = 34
        '
        'ExchangeSchemasListBox
        '
        Me.ExchangeSchemasListBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ExchangeSchemasListBox.FormattingEnabled = True
        Me.ExchangeSchemasListBox.Location = New System.Drawing.Point(0, 0)
        Me.ExchangeSchemasListBox.Name = "ExchangeSchemasListBox"
        Me.ExchangeSchemasListBox.Size = New System.Drawing.Size(368, 606)
        Me.ExchangeSchemasListBox.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(197, 166)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(77, 13)
        Me.Label6.TabIndex = 63
        Me.Label6.Text = "Формат даты"
        '
        'DateFormatComboBox
        '
        Me.DateFormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DateFormatComboBox.DropDownWidth = 80
        Me.DateFormatComboBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.DateFormatComboBox.FormattingEnabled = True
        Me.DateFormatComboBox.Items.AddRange(New Object() {"dd.MM.yy", "dd.MM.yyyy"})
        Me.DateFormatComboBox.Location = New System.Drawing.Point(276, 163)
        Me.DateFormatComboBox.Name = "DateFormatComboBox"
        Me.DateFormatComboBox.Size = New System.Drawing.Size(40, 21)
        Me.DateFormatComboBox.TabIndex = 62
        '
        'ActionItemIdComboBox
        '
        Me.ActionItemIdComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ActionItemIdComboBox.Enabled = False
        Me.ActionItemIdComboBox.FormattingEnabled = True
        Me.ActionItemIdComboBox.Items.AddRange(New Object() {"<Нет действий>", "Пересчет прайса"})
        Me.ActionItemIdComboBox.Location = New System.Drawing.Point(6, 262)
        Me.ActionItemIdComboBox.Name = "ActionItemIdComboBox"
        Me.ActionItemIdComboBox.Size = New System.Drawing.Size(310, 21)
        Me.ActionItemIdComboBox.TabIndex = 61
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(3, 290)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(187, 13)
        Me.Label7.TabIndex = 60
        Me.Label7.Text = "После выгрузки проставить статус"
        '
        'actionLabel
        '
        Me.actionLabel.AutoSize = True
        Me.actionLabel.Location = New System.Drawing.Point(3, 220)
        Me.actionLabel.Name = "actionLabel"
        Me.actionLabel.Size = New System.Drawing.Size(147, 13)
        Me.actionLabel.TabIndex = 60
        Me.actionLabel.Text = "Действие перед выгрузкой"
        '
        'StatusComboBox
        '
        Me.StatusComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.StatusComboBox.FormattingEnabled = True
        Me.StatusComboBox.Items.AddRange(New Object() {"<Нет действий>", "Пересчет прайса"})
        Me.StatusComboBox.Location = New System.Drawing.Point(6, 306)
        Me.StatusComboBox.Name = "StatusComboBox"
        Me.StatusComboBox.Size = New System.Drawing.Size(310, 21)
        Me.StatusComboBox.TabIndex = 59
        '
        'ActionTypeComboBox
        '
        Me.ActionTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ActionTypeComboBox.FormattingEnabled = True
        Me.ActionTypeComboBox.Items.AddRange(New Object() {"<Нет действий>", "Пересчет прайса"})
        Me.ActionTypeComboBox.Location = New System.Drawing.Point(6, 236)
        Me.ActionTypeComboBox.Name = "ActionTypeComboBox"
        Me.ActionTypeComboBox.Size = New System.Drawing.Size(310, 21)
        Me.ActionTypeComboBox.TabIndex = 59
        '
        'ExportPathClearButton
        '
        Me.ExportPathClearButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ExportPathClearButton.BackColor = System.Drawing.SystemColors.Control
        Me.ExportPathClearButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ExportPathClearButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ExportPathClearButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ExportPathClearButton.Location = New System.Drawing.Point(260, 94)
        Me.ExportPathClearButton.Name = "ExportPathClearButton"
        Me.ExportPathClearButton.Size = New System.Drawing.Size(25, 22)
        Me.ExportPathClearButton.TabIndex = 53
        Me.ExportPathClearButton.Text = "Х"
        Me.ExportPathClearButton.UseVisualStyleBackColor = True
        '
        'ExportPathBrowseButton
        '
        Me.ExportPathBrowseButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ExportPathBrowseButton.BackColor = System.Drawing.SystemColors.Control
        Me.ExportPathBrowseButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ExportPathBrowseButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ExportPathBrowseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ExportPathBrowseButton.Location = New System.Drawing.Point(291, 94)
        Me.ExportPathBrowseButton.Name = "ExportPathBrowseButton"
        Me.ExportPathBrowseButton.Size = New System.Drawing.Size(25, 22)
        Me.ExportPathBrowseButton.TabIndex = 53
        Me.ExportPathBrowseButton.Text = "..."
        Me.ExportPathBrowseButton.UseVisualStyleBackColor = True
        '
        'TemplatePathBrowseButton
        '
        Me.TemplatePathBrowseButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.TemplatePathBrowseButton.BackColor = System.Drawing.SystemColors.Control
        Me.TemplatePathBrowseButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.TemplatePathBrowseButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.TemplatePathBrowseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.TemplatePathBrowseButton.Location = New System.Drawing.Point(291, 69)
        Me.TemplatePathBrowseButton.Name = "TemplatePathBrowseButton"
        Me.TemplatePathBrowseButton.Size = New System.Drawing.Size(25, 22)
        Me.TemplatePathBrowseButton.TabIndex = 53
        Me.TemplatePathBrowseButton.Text = "..."
        Me.TemplatePathBrowseButton.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(175, 194)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(73, 13)
        Me.Label4.TabIndex = 52
        Me.Label4.Text = "Разделитель"
        '
        'DecimalSeparatorComboBox
        '
        Me.DecimalSeparatorComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DecimalSeparatorComboBox.Font = New System.Drawing.Font("Arial Black", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.DecimalSeparatorComboBox.FormattingEnabled = True
        Me.DecimalSeparatorComboBox.Items.AddRange(New Object() {".", ",", "-"})
        Me.DecimalSeparatorComboBox.Location = New System.Drawing.Point(276, 190)
        Me.DecimalSeparatorComboBox.Name = "DecimalSeparatorComboBox"
        Me.DecimalSeparatorComboBox.Size = New System.Drawing.Size(40, 23)
        Me.DecimalSeparatorComboBox.TabIndex = 51
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 194)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(62, 13)
        Me.Label3.TabIndex = 50
        Me.Label3.Text = "Кодировка"
        '
        'EncodingComboBox
        '
        Me.EncodingComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.EncodingComboBox.FormattingEnabled = True
        Me.EncodingComboBox.Location = New System.Drawing.Point(71, 191)
        Me.EncodingComboBox.Name = "EncodingComboBox"
        Me.EncodingComboBox.Size = New System.Drawing.Size(98, 21)
        Me.EncodingComboBox.TabIndex = 49
        '
        'CheckStructureFieldsButton
        '
        Me.CheckStructureFieldsButton.Image = My.Resources.Resources.arrow_down
        Me.CheckStructureFieldsButton.Location = New System.Drawing.Point(156, 123)
        Me.CheckStructureFieldsButton.Name = "CheckStructureFieldsButton"
        Me.CheckStructureFieldsButton.Size = New System.Drawing.Size(57, 35)
        Me.CheckStructureFieldsButton.TabIndex = 48
        Me.CheckStructureFieldsButton.Text = "поля"
        Me.CheckStructureFieldsButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CheckStructureFieldsButton.UseVisualStyleBackColor = True
        '
        'dateIntervalLabel
        '
        Me.dateIntervalLabel.AutoSize = True
        Me.dateIntervalLabel.Location = New System.Drawing.Point(3, 167)
        Me.dateIntervalLabel.Name = "dateIntervalLabel"
        Me.dateIntervalLabel.Size = New System.Drawing.Size(76, 13)
        Me.dateIntervalLabel.TabIndex = 47
        Me.dateIntervalLabel.Text = "Интервал дат"
        Me.dateIntervalLabel.Visible = False
        '
        'ExportPathLabel
        '
        Me.ExportPathLabel.AutoSize = True
        Me.ExportPathLabel.Location = New System.Drawing.Point(3, 99)
        Me.ExportPathLabel.Name = "ExportPathLabel"
        Me.ExportPathLabel.Size = New System.Drawing.Size(81, 13)
        Me.ExportPathLabel.TabIndex = 45
        Me.ExportPathLabel.Text = "Путь экспорта"
        '
        'dateIntervalComboBox
        '
        Me.dateIntervalComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.dateIntervalComboBox.FormattingEnabled = True
        Me.dateIntervalComboBox.Location = New System.Drawing.Point(85, 164)
        Me.dateIntervalComboBox.Name = "dateIntervalComboBox"
        Me.dateIntervalComboBox.Size = New System.Drawing.Size(84, 21)
        Me.dateIntervalComboBox.TabIndex = 46
        Me.dateIntervalComboBox.Visible = False
        '
        'ExportPathTextBox
        '
        Me.ExportPathTextBox.Location = New System.Drawing.Point(85, 95)
        Me.ExportPathTextBox.Name = "ExportPathTextBox"
        Me.ExportPathTextBox.ReadOnly = True
        Me.ExportPathTextBox.Size = New System.Drawing.Size(169, 20)
        Me.ExportPathTextBox.TabIndex = 44
        '
        'TemplatePathLabel
        '
        Me.TemplatePathLabel.AutoSize = True
        Me.TemplatePathLabel.Location = New System.Drawing.Point(3, 74)
        Me.TemplatePathLabel.Name = "TemplatePathLabel"
        Me.TemplatePathLabel.Size = New System.Drawing.Size(46, 13)
        Me.TemplatePathLabel.TabIndex = 45
        Me.TemplatePathLabel.Text = "Шаблон"
        '
        'TemplateFilePathTextBox
        '
        Me.TemplateFilePathTextBox.Location = New System.Drawing.Point(52, 70)
        Me.TemplateFilePathTextBox.Name = "TemplateFilePathTextBox"
        Me.TemplateFilePathTextBox.ReadOnly = True
        Me.TemplateFilePathTextBox.Size = New System.Drawing.Size(233, 20)
        Me.TemplateFilePathTextBox.TabIndex = 44
        '
        'fieldsGridLabel
        '
        Me.fieldsGridLabel.AutoSize = True
        Me.fieldsGridLabel.Location = New System.Drawing.Point(0, 335)
        Me.fieldsGridLabel.Name = "fieldsGridLabel"
        Me.fieldsGridLabel.Size = New System.Drawing.Size(71, 13)
        Me.fieldsGridLabel.TabIndex = 43
        Me.fieldsGridLabel.Text = "Конструктор"
        '
        'FieldsDataGrid
        '
        Me.FieldsDataGrid.AllowUserToAddRows = False
        Me.FieldsDataGrid.AllowUserToDeleteRows = False
        Me.FieldsDataGrid.AllowUserToOrderColumns = True
        Me.FieldsDataGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FieldsDataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.FieldsDataGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.OrderCol, Me.SelectedCol, Me.NameCol, Me.TableCol, Me.AuxIdCol, Me.FieldIdCol})
        Me.FieldsDataGrid.Location = New System.Drawing.Point(3, 351)
        Me.FieldsDataGrid.Name = "FieldsDataGrid"
        Me.FieldsDataGrid.RowHeadersVisible = False
        Me.FieldsDataGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FieldsDataGrid.Size = New System.Drawing.Size(321, 252)
        Me.FieldsDataGrid.TabIndex = 42
        Me.FieldsDataGrid.Visible = False
        '
        'OrderCol
        '
        Me.OrderCol.Frozen = True
        Me.OrderCol.HeaderText = "№"
        Me.OrderCol.Name = "OrderCol"
        Me.OrderCol.ReadOnly = True
        Me.OrderCol.Width = 25
        '
        'SelectedCol
        '
        Me.SelectedCol.HeaderText = " "
        Me.SelectedCol.Name = "SelectedCol"
        Me.SelectedCol.Width = 20
        '
        'NameCol
        '
        Me.NameCol.HeaderText = "Поле"
        Me.NameCol.Name = "NameCol"
        Me.NameCol.ReadOnly = True
        '
        'TableCol
        '
        Me.TableCol.HeaderText = "Справочник"
        Me.TableCol.Name = "TableCol"
        Me.TableCol.ReadOnly = True
        '
        'AuxIdCol
        '
        Me.AuxIdCol.HeaderText = "Код записи в таблице"
        Me.AuxIdCol.Name = "AuxIdCol"
        Me.AuxIdCol.Visible = False
        '
        'FieldIdCol
        '
        Me.FieldIdCol.HeaderText = "Код поля"
        Me.FieldIdCol.Name = "FieldIdCol"
        Me.FieldIdCol.Visible = False
        '
        'StructureEditButton
        '
        Me.StructureEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.StructureEditButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.StructureEditButton.Enabled = False
        Me.StructureEditButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.StructureEditButton.Location = New System.Drawing.Point(241, 122)
        Me.StructureEditButton.Name = "StructureEditButton"
        Me.StructureEditButton.Size = New System.Drawing.Size(75, 35)
        Me.StructureEditButton.TabIndex = 39
        Me.StructureEditButton.Text = "Структура"
        Me.StructureEditButton.UseVisualStyleBackColor = True
        '
        'FilterEditButton
        '
        Me.FilterEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.FilterEditButton.BackgroundImage = My.Resources.Resources.Фильтр22х22
        Me.FilterEditButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.FilterEditButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.FilterEditButton.Location = New System.Drawing.Point(3, 123)
        Me.FilterEditButton.Name = "FilterEditButton"
        Me.FilterEditButton.Size = New System.Drawing.Size(71, 35)
        Me.FilterEditButton.TabIndex = 38
        Me.FilterEditButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.FilterEditButton.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 37
        Me.Label2.Text = "Тип"
        '
        'SchemaTypeComboBox
        '
        Me.SchemaTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SchemaTypeComboBox.FormattingEnabled = True
        Me.SchemaTypeComboBox.Items.AddRange(New Object() {"Экспорт документов в Excel и DBF", "Экспорт отчетов в Excel и DBF", "Экспорт документов в XML", "Экспорт документов в TMS", "Экспорт маршрутных листов в TMS"})
        Me.SchemaTypeComboBox.Location = New System.Drawing.Point(148, 43)
        Me.SchemaTypeComboBox.Name = "SchemaTypeComboBox"
        Me.SchemaTypeComboBox.Size = New System.Drawing.Size(168, 21)
        Me.SchemaTypeComboBox.TabIndex = 36
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 1)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 13)
        Me.Label1.TabIndex = 35
        Me.Label1.Text = "Наименование"
        '
        'SchemaNameTextBox
        '
        Me.SchemaNameTextBox.Location = New System.Drawing.Point(6, 18)
        Me.SchemaNameTextBox.Name = "SchemaNameTextBox"
        Me.SchemaNameTextBox.Size = New System.Drawing.Size(310, 20)
        Me.SchemaNameTextBox.TabIndex = 34
        '
        'openFileDialog1
        '
        Me.openFileDialog1.FileName = "OpenFileDialog1"
        '
        'MarketExchangeExportSchemaForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(730, 659)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.DeleteSchemaButton)
        Me.Controls.Add(Me.AddSchemaButton)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "MarketExchangeExportSchemaForm"
        Me.Text = "Схемы экспорта"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.FieldsDataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AddSchemaButton As System.Windows.Forms.Button
    Friend WithEvents DeleteSchemaButton As System.Windows.Forms.Button
    Friend WithEvents NameField As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TableField As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ExchangeSchemasListBox As System.Windows.Forms.ListBox
    Friend WithEvents TemplatePathLabel As System.Windows.Forms.Label
    Friend WithEvents TemplateFilePathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SchemaTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SchemaNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TemplatePathBrowseButton As System.Windows.Forms.Button
    Friend WithEvents folderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents DecimalSeparatorComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents EncodingComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents CheckStructureFieldsButton As System.Windows.Forms.Button
    Friend WithEvents dateIntervalLabel As System.Windows.Forms.Label
    Friend WithEvents dateIntervalComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents fieldsGridLabel As System.Windows.Forms.Label
    Friend WithEvents FieldsDataGrid As System.Windows.Forms.DataGridView
    Friend WithEvents OrderCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SelectedCol As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents NameCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TableCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AuxIdCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldIdCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StructureEditButton As System.Windows.Forms.Button
    Friend WithEvents FilterEditButton As System.Windows.Forms.Button
    Friend WithEvents ActionItemIdComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents actionLabel As System.Windows.Forms.Label
    Friend WithEvents ActionTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents DateFormatComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents StatusComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ExportPathBrowseButton As System.Windows.Forms.Button
    Friend WithEvents ExportPathLabel As System.Windows.Forms.Label
    Friend WithEvents ExportPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ExportPathClearButton As System.Windows.Forms.Button
    Friend WithEvents openFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
