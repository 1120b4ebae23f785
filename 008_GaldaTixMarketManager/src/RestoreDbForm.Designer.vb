<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RestoreDbForm
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle108 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle109 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle110 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RestoreDbForm))
        Dim DataGridViewCellStyle111 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle112 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle113 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.bakTrnDataGridView = New System.Windows.Forms.DataGridView
        Me.fileTypeColumn = New System.Windows.Forms.DataGridViewImageColumn
        Me.checkMakedColumn = New System.Windows.Forms.DataGridViewImageColumn
        Me.dateColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.fileColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.sizeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.firstLsnColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.lastLsnColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.restoreDbButton = New System.Windows.Forms.Button
        Me.baseNameComboBox = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.bakFileNameTextBox = New System.Windows.Forms.TextBox
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.mdfLdfFilePathDataGridView = New System.Windows.Forms.DataGridView
        Me.logicFileNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.realFileNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.restoreDbProgressBar = New System.Windows.Forms.ProgressBar
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.msg = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.bakFileBrowseButton = New System.Windows.Forms.Button
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.bakOpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.cbRestoreIntegrations = New System.Windows.Forms.CheckBox
        CType(Me.bakTrnDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.mdfLdfFilePathDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'bakTrnDataGridView
        '
        Me.bakTrnDataGridView.AllowUserToAddRows = False
        Me.bakTrnDataGridView.AllowUserToDeleteRows = False
        Me.bakTrnDataGridView.AllowUserToResizeRows = False
        Me.bakTrnDataGridView.BackgroundColor = System.Drawing.Color.White
        Me.bakTrnDataGridView.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle108.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle108.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle108.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle108.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle108.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle108.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.bakTrnDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle108
        Me.bakTrnDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.bakTrnDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.fileTypeColumn, Me.checkMakedColumn, Me.dateColumn, Me.fileColumn, Me.sizeColumn, Me.firstLsnColumn, Me.lastLsnColumn})
        DataGridViewCellStyle109.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle109.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle109.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle109.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle109.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle109.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle109.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.bakTrnDataGridView.DefaultCellStyle = DataGridViewCellStyle109
        Me.bakTrnDataGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bakTrnDataGridView.Location = New System.Drawing.Point(3, 3)
        Me.bakTrnDataGridView.MultiSelect = False
        Me.bakTrnDataGridView.Name = "bakTrnDataGridView"
        Me.bakTrnDataGridView.ReadOnly = True
        DataGridViewCellStyle110.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle110.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle110.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle110.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle110.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle110.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle110.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.bakTrnDataGridView.RowHeadersDefaultCellStyle = DataGridViewCellStyle110
        Me.bakTrnDataGridView.RowHeadersVisible = False
        Me.bakTrnDataGridView.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.bakTrnDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.bakTrnDataGridView.ShowRowErrors = False
        Me.bakTrnDataGridView.Size = New System.Drawing.Size(523, 354)
        Me.bakTrnDataGridView.TabIndex = 0
        '
        'fileTypeColumn
        '
        Me.fileTypeColumn.HeaderText = "Тип"
        Me.fileTypeColumn.Name = "fileTypeColumn"
        Me.fileTypeColumn.ReadOnly = True
        Me.fileTypeColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.fileTypeColumn.Width = 35
        '
        'checkMakedColumn
        '
        Me.checkMakedColumn.HeaderText = " "
        Me.checkMakedColumn.Image = CType(resources.GetObject("checkMakedColumn.Image"), System.Drawing.Image)
        Me.checkMakedColumn.Name = "checkMakedColumn"
        Me.checkMakedColumn.ReadOnly = True
        Me.checkMakedColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.checkMakedColumn.Width = 80
        '
        'dateColumn
        '
        Me.dateColumn.HeaderText = "Время"
        Me.dateColumn.Name = "dateColumn"
        Me.dateColumn.ReadOnly = True
        Me.dateColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dateColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'fileColumn
        '
        Me.fileColumn.HeaderText = "Файл"
        Me.fileColumn.Name = "fileColumn"
        Me.fileColumn.ReadOnly = True
        Me.fileColumn.Width = 200
        '
        'sizeColumn
        '
        Me.sizeColumn.HeaderText = "Размер"
        Me.sizeColumn.Name = "sizeColumn"
        Me.sizeColumn.ReadOnly = True
        Me.sizeColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.sizeColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.sizeColumn.Width = 80
        '
        'firstLsnColumn
        '
        Me.firstLsnColumn.HeaderText = "Первая транзакция"
        Me.firstLsnColumn.Name = "firstLsnColumn"
        Me.firstLsnColumn.ReadOnly = True
        '
        'lastLsnColumn
        '
        Me.lastLsnColumn.HeaderText = "Последняя транзакция"
        Me.lastLsnColumn.Name = "lastLsnColumn"
        Me.lastLsnColumn.ReadOnly = True
        '
        'restoreDbButton
        '
        Me.restoreDbButton.BackColor = System.Drawing.SystemColors.Control
        Me.restoreDbButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.restoreDbButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.restoreDbButton.Location = New System.Drawing.Point(453, 501)
        Me.restoreDbButton.Name = "restoreDbButton"
        Me.restoreDbButton.Size = New System.Drawing.Size(84, 23)
        Me.restoreDbButton.TabIndex = 2
        Me.restoreDbButton.Text = "Восстановить"
        Me.restoreDbButton.UseVisualStyleBackColor = True
        '
        'baseNameComboBox
        '
        Me.baseNameComboBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.baseNameComboBox.FormattingEnabled = True
        Me.baseNameComboBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.baseNameComboBox.Location = New System.Drawing.Point(372, 82)
        Me.baseNameComboBox.Name = "baseNameComboBox"
        Me.baseNameComboBox.Size = New System.Drawing.Size(160, 21)
        Me.baseNameComboBox.Sorted = True
        Me.baseNameComboBox.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(369, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(102, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Восстановить как:"
        '
        'bakFileNameTextBox
        '
        Me.bakFileNameTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.bakFileNameTextBox.Location = New System.Drawing.Point(4, 82)
        Me.bakFileNameTextBox.MaxLength = 512
        Me.bakFileNameTextBox.Name = "bakFileNameTextBox"
        Me.bakFileNameTextBox.ReadOnly = True
        Me.bakFileNameTextBox.Size = New System.Drawing.Size(299, 20)
        Me.bakFileNameTextBox.TabIndex = 7
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "")
        Me.ImageList2.Images.SetKeyName(1, "")
        Me.ImageList2.Images.SetKeyName(2, "")
        Me.ImageList2.Images.SetKeyName(3, "")
        Me.ImageList2.Images.SetKeyName(4, "none.bmp")
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(4, 109)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(537, 386)
        Me.TabControl1.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.TabPage1.Controls.Add(Me.bakTrnDataGridView)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(529, 360)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Резервная копия"
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.TabPage2.Controls.Add(Me.mdfLdfFilePathDataGridView)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(529, 370)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Пути для файлов базы данных"
        '
        'mdfLdfFilePathDataGridView
        '
        Me.mdfLdfFilePathDataGridView.AllowUserToAddRows = False
        Me.mdfLdfFilePathDataGridView.AllowUserToDeleteRows = False
        Me.mdfLdfFilePathDataGridView.BackgroundColor = System.Drawing.Color.White
        Me.mdfLdfFilePathDataGridView.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle111.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle111.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle111.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle111.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle111.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle111.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle111.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.mdfLdfFilePathDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle111
        Me.mdfLdfFilePathDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.mdfLdfFilePathDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.logicFileNameColumn, Me.realFileNameColumn})
        DataGridViewCellStyle112.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle112.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle112.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle112.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle112.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle112.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle112.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.mdfLdfFilePathDataGridView.DefaultCellStyle = DataGridViewCellStyle112
        Me.mdfLdfFilePathDataGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mdfLdfFilePathDataGridView.Location = New System.Drawing.Point(3, 3)
        Me.mdfLdfFilePathDataGridView.Name = "mdfLdfFilePathDataGridView"
        DataGridViewCellStyle113.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle113.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle113.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle113.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle113.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle113.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle113.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.mdfLdfFilePathDataGridView.RowHeadersDefaultCellStyle = DataGridViewCellStyle113
        Me.mdfLdfFilePathDataGridView.RowHeadersVisible = False
        Me.mdfLdfFilePathDataGridView.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.mdfLdfFilePathDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.mdfLdfFilePathDataGridView.Size = New System.Drawing.Size(523, 364)
        Me.mdfLdfFilePathDataGridView.TabIndex = 0
        '
        'logicFileNameColumn
        '
        Me.logicFileNameColumn.FillWeight = 200.0!
        Me.logicFileNameColumn.HeaderText = "Логическое имя файла"
        Me.logicFileNameColumn.Name = "logicFileNameColumn"
        Me.logicFileNameColumn.ReadOnly = True
        Me.logicFileNameColumn.Width = 200
        '
        'realFileNameColumn
        '
        Me.realFileNameColumn.FillWeight = 330.0!
        Me.realFileNameColumn.HeaderText = "Физическое имя файла"
        Me.realFileNameColumn.Name = "realFileNameColumn"
        Me.realFileNameColumn.Width = 330
        '
        'restoreDbProgressBar
        '
        Me.restoreDbProgressBar.Location = New System.Drawing.Point(4, 501)
        Me.restoreDbProgressBar.Name = "restoreDbProgressBar"
        Me.restoreDbProgressBar.Size = New System.Drawing.Size(438, 20)
        Me.restoreDbProgressBar.Step = 15
        Me.restoreDbProgressBar.TabIndex = 10
        Me.restoreDbProgressBar.UseWaitCursor = True
        Me.restoreDbProgressBar.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), System.Drawing.Image)
        Me.Panel1.Controls.Add(Me.msg)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 11
        '
        'msg
        '
        Me.msg.AutoSize = True
        Me.msg.BackColor = System.Drawing.Color.Transparent
        Me.msg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.msg.Location = New System.Drawing.Point(9, 20)
        Me.msg.Name = "msg"
        Me.msg.Size = New System.Drawing.Size(11, 16)
        Me.msg.TabIndex = 0
        Me.msg.Text = " "
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(129, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Файл резервной копии:"
        '
        'bakFileBrowseButton
        '
        Me.bakFileBrowseButton.BackColor = System.Drawing.SystemColors.Control
        Me.bakFileBrowseButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bakFileBrowseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.bakFileBrowseButton.Location = New System.Drawing.Point(309, 80)
        Me.bakFileBrowseButton.Name = "bakFileBrowseButton"
        Me.bakFileBrowseButton.Size = New System.Drawing.Size(40, 23)
        Me.bakFileBrowseButton.TabIndex = 13
        Me.bakFileBrowseButton.Text = "..."
        Me.bakFileBrowseButton.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog2"
        '
        'bakOpenFileDialog
        '
        Me.bakOpenFileDialog.DefaultExt = "bak"
        Me.bakOpenFileDialog.Filter = "bak files (*.bak)|*.bak"
        Me.bakOpenFileDialog.RestoreDirectory = True
        Me.bakOpenFileDialog.Title = "Укажите файл полной копии базы данных"
        '
        'cbRestoreIntegrations
        '
        Me.cbRestoreIntegrations.AutoSize = True
        Me.cbRestoreIntegrations.Checked = True
        Me.cbRestoreIntegrations.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbRestoreIntegrations.Location = New System.Drawing.Point(4, 527)
        Me.cbRestoreIntegrations.Name = "cbRestoreIntegrations"
        Me.cbRestoreIntegrations.Size = New System.Drawing.Size(178, 17)
        Me.cbRestoreIntegrations.TabIndex = 14
        Me.cbRestoreIntegrations.Text = "Включить механизмы обмена"
        Me.cbRestoreIntegrations.UseVisualStyleBackColor = True
        '
        'RestoreDbForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.cbRestoreIntegrations)
        Me.Controls.Add(Me.bakFileBrowseButton)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.restoreDbProgressBar)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.bakFileNameTextBox)
        Me.Controls.Add(Me.baseNameComboBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.restoreDbButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "RestoreDbForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Восстановление базы"
        CType(Me.bakTrnDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        CType(Me.mdfLdfFilePathDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bakTrnDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents restoreDbButton As System.Windows.Forms.Button
    Friend WithEvents baseNameComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents bakFileNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents mdfLdfFilePathDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents restoreDbProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents msg As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bakFileBrowseButton As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents bakOpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents fileTypeColumn As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents checkMakedColumn As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents dateColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents fileColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents sizeColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents firstLsnColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lastLsnColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents logicFileNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents realFileNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cbRestoreIntegrations As System.Windows.Forms.CheckBox
End Class
