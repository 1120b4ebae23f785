<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PlanDatabasesForm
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PlanDatabasesForm))
        Me.plansDataGridView = New System.Windows.Forms.DataGridView()
        Me.planNameDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.baseNameDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.planBackupPathDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.planDescriptionDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.planCreateDateDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.planContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.newPlanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.saveAsPlanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.openPlanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.changePlanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.deletePlanToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.newPlanButton = New System.Windows.Forms.Button()
        Me.changePlanButton = New System.Windows.Forms.Button()
        Me.deletePlanButton = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.planOpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.planSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        CType(Me.plansDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.planContextMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'plansDataGridView
        '
        Me.plansDataGridView.AllowUserToAddRows = False
        Me.plansDataGridView.AllowUserToDeleteRows = False
        Me.plansDataGridView.AllowUserToResizeRows = False
        Me.plansDataGridView.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.plansDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.plansDataGridView.ColumnHeadersHeight = 20
        Me.plansDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.plansDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.planNameDataGridViewTextBoxColumn, Me.baseNameDataGridViewTextBoxColumn, Me.planBackupPathDataGridViewTextBoxColumn, Me.planDescriptionDataGridViewTextBoxColumn, Me.planCreateDateDataGridViewTextBoxColumn})
        Me.plansDataGridView.ContextMenuStrip = Me.planContextMenuStrip
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.plansDataGridView.DefaultCellStyle = DataGridViewCellStyle5
        Me.plansDataGridView.Location = New System.Drawing.Point(9, 79)
        Me.plansDataGridView.MultiSelect = False
        Me.plansDataGridView.Name = "plansDataGridView"
        Me.plansDataGridView.ReadOnly = True
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.plansDataGridView.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.plansDataGridView.RowHeadersVisible = False
        Me.plansDataGridView.RowTemplate.Height = 18
        Me.plansDataGridView.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.plansDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.plansDataGridView.Size = New System.Drawing.Size(521, 426)
        Me.plansDataGridView.TabIndex = 0
        '
        'planNameDataGridViewTextBoxColumn
        '
        Me.planNameDataGridViewTextBoxColumn.FillWeight = 165.0!
        Me.planNameDataGridViewTextBoxColumn.HeaderText = "Имя плана"
        Me.planNameDataGridViewTextBoxColumn.Name = "planNameDataGridViewTextBoxColumn"
        Me.planNameDataGridViewTextBoxColumn.ReadOnly = True
        Me.planNameDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.planNameDataGridViewTextBoxColumn.Width = 140
        '
        'baseNameDataGridViewTextBoxColumn
        '
        Me.baseNameDataGridViewTextBoxColumn.HeaderText = "База данных"
        Me.baseNameDataGridViewTextBoxColumn.Name = "baseNameDataGridViewTextBoxColumn"
        Me.baseNameDataGridViewTextBoxColumn.ReadOnly = True
        Me.baseNameDataGridViewTextBoxColumn.Width = 90
        '
        'planBackupPathDataGridViewTextBoxColumn
        '
        Me.planBackupPathDataGridViewTextBoxColumn.FillWeight = 115.0!
        Me.planBackupPathDataGridViewTextBoxColumn.HeaderText = "Путь"
        Me.planBackupPathDataGridViewTextBoxColumn.Name = "planBackupPathDataGridViewTextBoxColumn"
        Me.planBackupPathDataGridViewTextBoxColumn.ReadOnly = True
        Me.planBackupPathDataGridViewTextBoxColumn.Width = 115
        '
        'planDescriptionDataGridViewTextBoxColumn
        '
        Me.planDescriptionDataGridViewTextBoxColumn.FillWeight = 120.0!
        Me.planDescriptionDataGridViewTextBoxColumn.HeaderText = "Расписание"
        Me.planDescriptionDataGridViewTextBoxColumn.Name = "planDescriptionDataGridViewTextBoxColumn"
        Me.planDescriptionDataGridViewTextBoxColumn.ReadOnly = True
        Me.planDescriptionDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.planDescriptionDataGridViewTextBoxColumn.Width = 120
        '
        'planCreateDateDataGridViewTextBoxColumn
        '
        Me.planCreateDateDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.planCreateDateDataGridViewTextBoxColumn.HeaderText = "Дата создания"
        Me.planCreateDateDataGridViewTextBoxColumn.Name = "planCreateDateDataGridViewTextBoxColumn"
        Me.planCreateDateDataGridViewTextBoxColumn.ReadOnly = True
        Me.planCreateDateDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'planContextMenuStrip
        '
        Me.planContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.newPlanToolStripMenuItem, Me.ToolStripSeparator1, Me.saveAsPlanToolStripMenuItem, Me.openPlanToolStripMenuItem, Me.ToolStripSeparator2, Me.changePlanToolStripMenuItem, Me.ToolStripMenuItem1, Me.deletePlanToolStripMenuItem})
        Me.planContextMenuStrip.Name = "Menu1"
        Me.planContextMenuStrip.Size = New System.Drawing.Size(163, 132)
        '
        'newPlanToolStripMenuItem
        '
        Me.newPlanToolStripMenuItem.Image = My.Resources.Resources.add
        Me.newPlanToolStripMenuItem.Name = "newPlanToolStripMenuItem"
        Me.newPlanToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.newPlanToolStripMenuItem.Text = "Новый план..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(159, 6)
        '
        'saveAsPlanToolStripMenuItem
        '
        Me.saveAsPlanToolStripMenuItem.Image = My.Resources.Resources.saveHS
        Me.saveAsPlanToolStripMenuItem.Name = "saveAsPlanToolStripMenuItem"
        Me.saveAsPlanToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.saveAsPlanToolStripMenuItem.Text = "Сохранить как..."
        '
        'openPlanToolStripMenuItem
        '
        Me.openPlanToolStripMenuItem.Image = My.Resources.Resources.openHS
        Me.openPlanToolStripMenuItem.Name = "openPlanToolStripMenuItem"
        Me.openPlanToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.openPlanToolStripMenuItem.Text = "Загрузить..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(159, 6)
        '
        'changePlanToolStripMenuItem
        '
        Me.changePlanToolStripMenuItem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.changePlanToolStripMenuItem.Image = My.Resources.Resources.clock_edit
        Me.changePlanToolStripMenuItem.Name = "changePlanToolStripMenuItem"
        Me.changePlanToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.changePlanToolStripMenuItem.Text = "Изменить..."
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(159, 6)
        '
        'deletePlanToolStripMenuItem
        '
        Me.deletePlanToolStripMenuItem.Image = My.Resources.Resources.cross
        Me.deletePlanToolStripMenuItem.Name = "deletePlanToolStripMenuItem"
        Me.deletePlanToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.deletePlanToolStripMenuItem.Text = "Удалить"
        '
        'newPlanButton
        '
        Me.newPlanButton.BackColor = System.Drawing.SystemColors.Control
        Me.newPlanButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.newPlanButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.newPlanButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.newPlanButton.Location = New System.Drawing.Point(131, 511)
        Me.newPlanButton.Name = "newPlanButton"
        Me.newPlanButton.Size = New System.Drawing.Size(90, 23)
        Me.newPlanButton.TabIndex = 1
        Me.newPlanButton.Text = "Новый план"
        Me.newPlanButton.UseVisualStyleBackColor = True
        '
        'changePlanButton
        '
        Me.changePlanButton.BackColor = System.Drawing.SystemColors.Control
        Me.changePlanButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.changePlanButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.changePlanButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.changePlanButton.Location = New System.Drawing.Point(227, 511)
        Me.changePlanButton.Name = "changePlanButton"
        Me.changePlanButton.Size = New System.Drawing.Size(90, 23)
        Me.changePlanButton.TabIndex = 2
        Me.changePlanButton.Text = "Изменить"
        Me.changePlanButton.UseVisualStyleBackColor = True
        '
        'deletePlanButton
        '
        Me.deletePlanButton.BackColor = System.Drawing.SystemColors.Control
        Me.deletePlanButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.deletePlanButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.deletePlanButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.deletePlanButton.Location = New System.Drawing.Point(323, 511)
        Me.deletePlanButton.Name = "deletePlanButton"
        Me.deletePlanButton.Size = New System.Drawing.Size(90, 23)
        Me.deletePlanButton.TabIndex = 3
        Me.deletePlanButton.Text = "Удалить"
        Me.deletePlanButton.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 63)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(192, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Планы резервирования баз данных:"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), System.Drawing.Image)
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 5
        '
        'planOpenFileDialog
        '
        Me.planOpenFileDialog.DefaultExt = "mbk"
        Me.planOpenFileDialog.Filter = "mbk файлы|*.mbk"
        Me.planOpenFileDialog.RestoreDirectory = True
        Me.planOpenFileDialog.SupportMultiDottedExtensions = True
        Me.planOpenFileDialog.Title = "Загрузить план"
        '
        'planSaveFileDialog
        '
        Me.planSaveFileDialog.DefaultExt = "mbk"
        Me.planSaveFileDialog.Filter = "mbk файлы|*.mbk"
        Me.planSaveFileDialog.RestoreDirectory = True
        Me.planSaveFileDialog.SupportMultiDottedExtensions = True
        Me.planSaveFileDialog.Title = "Сохранить план"
        '
        'PlanDatabasesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.plansDataGridView)
        Me.Controls.Add(Me.newPlanButton)
        Me.Controls.Add(Me.changePlanButton)
        Me.Controls.Add(Me.deletePlanButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "PlanDatabasesForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Планы резервирования баз данных"
        CType(Me.plansDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.planContextMenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents plansDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents newPlanButton As System.Windows.Forms.Button
    Friend WithEvents changePlanButton As System.Windows.Forms.Button
    Friend WithEvents deletePlanButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents planContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents changePlanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents deletePlanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents newPlanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents saveAsPlanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents openPlanToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents planNameDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents baseNameDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents planBackupPathDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents planDescriptionDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents planCreateDateDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents planOpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents planSaveFileDialog As System.Windows.Forms.SaveFileDialog

End Class
