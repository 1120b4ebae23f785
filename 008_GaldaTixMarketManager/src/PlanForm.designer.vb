<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PlanForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PlanForm))
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.zag = New System.Windows.Forms.Label
        Me.createOrChangeButton = New System.Windows.Forms.Button
        Me.cancelEditButton = New System.Windows.Forms.Button
        Me.databaseNameComboBox = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.browseDirectoryForBakButton = New System.Windows.Forms.Button
        Me.directoryForBakTextBox = New System.Windows.Forms.TextBox
        Me.deleteOldBakCheckBox = New System.Windows.Forms.CheckBox
        Me.daysForRemoveOldBakNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.namePlanTextBox = New System.Windows.Forms.TextBox
        Me.transactionLogPeriodNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me.saveTransactionLogCheckBox = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.planScheduleControl = New GaldaTix.Controls.ScheduleEditor.ScheduleControl
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.backupPathFolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.copyBakTrnCheckBox = New System.Windows.Forms.CheckBox
        Me.pathCopyBakTrnTextBox = New System.Windows.Forms.TextBox
        Me.browseDirectoryForCopyBakTrnButton = New System.Windows.Forms.Button
        Me.Panel1.SuspendLayout()
        CType(Me.daysForRemoveOldBakNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.transactionLogPeriodNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), System.Drawing.Image)
        Me.Panel1.Controls.Add(Me.zag)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 0
        '
        'zag
        '
        Me.zag.AutoSize = True
        Me.zag.BackColor = System.Drawing.Color.Transparent
        Me.zag.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.zag.ForeColor = System.Drawing.SystemColors.Highlight
        Me.zag.Location = New System.Drawing.Point(12, 18)
        Me.zag.Name = "zag"
        Me.zag.Size = New System.Drawing.Size(20, 24)
        Me.zag.TabIndex = 0
        Me.zag.Text = "  "
        '
        'createOrChangeButton
        '
        Me.createOrChangeButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.createOrChangeButton.BackColor = System.Drawing.SystemColors.Control
        Me.createOrChangeButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.createOrChangeButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.createOrChangeButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.createOrChangeButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.createOrChangeButton.Location = New System.Drawing.Point(194, 358)
        Me.createOrChangeButton.Name = "createOrChangeButton"
        Me.createOrChangeButton.Size = New System.Drawing.Size(75, 23)
        Me.createOrChangeButton.TabIndex = 16
        Me.createOrChangeButton.Text = "Записать"
        Me.createOrChangeButton.UseVisualStyleBackColor = True
        '
        'cancelEditButton
        '
        Me.cancelEditButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelEditButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cancelEditButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.cancelEditButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cancelEditButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.cancelEditButton.Location = New System.Drawing.Point(275, 358)
        Me.cancelEditButton.Name = "cancelEditButton"
        Me.cancelEditButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelEditButton.TabIndex = 17
        Me.cancelEditButton.Text = "Отмена"
        Me.cancelEditButton.UseVisualStyleBackColor = True
        '
        'databaseNameComboBox
        '
        Me.databaseNameComboBox.BackColor = System.Drawing.SystemColors.Window
        Me.databaseNameComboBox.FormattingEnabled = True
        Me.databaseNameComboBox.Location = New System.Drawing.Point(208, 91)
        Me.databaseNameComboBox.Name = "databaseNameComboBox"
        Me.databaseNameComboBox.Size = New System.Drawing.Size(275, 21)
        Me.databaseNameComboBox.TabIndex = 2
        Me.databaseNameComboBox.Tag = "2"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "База данных:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 121)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(172, 13)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Путь хранения резервных копий"
        '
        'browseDirectoryForBakButton
        '
        Me.browseDirectoryForBakButton.BackColor = System.Drawing.SystemColors.Control
        Me.browseDirectoryForBakButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.browseDirectoryForBakButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.browseDirectoryForBakButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.browseDirectoryForBakButton.Location = New System.Drawing.Point(489, 117)
        Me.browseDirectoryForBakButton.Name = "browseDirectoryForBakButton"
        Me.browseDirectoryForBakButton.Size = New System.Drawing.Size(37, 23)
        Me.browseDirectoryForBakButton.TabIndex = 5
        Me.browseDirectoryForBakButton.Text = "..."
        Me.browseDirectoryForBakButton.UseVisualStyleBackColor = True
        '
        'directoryForBakTextBox
        '
        Me.directoryForBakTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.directoryForBakTextBox.Enabled = False
        Me.directoryForBakTextBox.Location = New System.Drawing.Point(208, 118)
        Me.directoryForBakTextBox.Name = "directoryForBakTextBox"
        Me.directoryForBakTextBox.ReadOnly = True
        Me.directoryForBakTextBox.Size = New System.Drawing.Size(275, 20)
        Me.directoryForBakTextBox.TabIndex = 4
        Me.directoryForBakTextBox.Tag = "9"
        '
        'deleteOldBakCheckBox
        '
        Me.deleteOldBakCheckBox.AutoSize = True
        Me.deleteOldBakCheckBox.Checked = True
        Me.deleteOldBakCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.deleteOldBakCheckBox.Location = New System.Drawing.Point(10, 46)
        Me.deleteOldBakCheckBox.Name = "deleteOldBakCheckBox"
        Me.deleteOldBakCheckBox.Size = New System.Drawing.Size(145, 17)
        Me.deleteOldBakCheckBox.TabIndex = 6
        Me.deleteOldBakCheckBox.Text = "Удалять копии старше:"
        Me.deleteOldBakCheckBox.UseVisualStyleBackColor = True
        '
        'daysForRemoveOldBakNumericUpDown
        '
        Me.daysForRemoveOldBakNumericUpDown.Location = New System.Drawing.Point(161, 45)
        Me.daysForRemoveOldBakNumericUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.daysForRemoveOldBakNumericUpDown.Name = "daysForRemoveOldBakNumericUpDown"
        Me.daysForRemoveOldBakNumericUpDown.Size = New System.Drawing.Size(39, 20)
        Me.daysForRemoveOldBakNumericUpDown.TabIndex = 7
        Me.daysForRemoveOldBakNumericUpDown.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(206, 47)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(31, 13)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "дней"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label14.Location = New System.Drawing.Point(9, 68)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(93, 13)
        Me.Label14.TabIndex = 38
        Me.Label14.Text = "Название плана:"
        '
        'namePlanTextBox
        '
        Me.namePlanTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.namePlanTextBox.Location = New System.Drawing.Point(208, 65)
        Me.namePlanTextBox.Name = "namePlanTextBox"
        Me.namePlanTextBox.Size = New System.Drawing.Size(275, 20)
        Me.namePlanTextBox.TabIndex = 1
        Me.namePlanTextBox.Tag = "1"
        '
        'transactionLogPeriodNumericUpDown
        '
        Me.transactionLogPeriodNumericUpDown.Location = New System.Drawing.Point(266, 19)
        Me.transactionLogPeriodNumericUpDown.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.transactionLogPeriodNumericUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.transactionLogPeriodNumericUpDown.Name = "transactionLogPeriodNumericUpDown"
        Me.transactionLogPeriodNumericUpDown.Size = New System.Drawing.Size(39, 20)
        Me.transactionLogPeriodNumericUpDown.TabIndex = 71
        Me.transactionLogPeriodNumericUpDown.Tag = "8"
        Me.transactionLogPeriodNumericUpDown.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'saveTransactionLogCheckBox
        '
        Me.saveTransactionLogCheckBox.AutoSize = True
        Me.saveTransactionLogCheckBox.Checked = True
        Me.saveTransactionLogCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.saveTransactionLogCheckBox.Location = New System.Drawing.Point(10, 20)
        Me.saveTransactionLogCheckBox.Name = "saveTransactionLogCheckBox"
        Me.saveTransactionLogCheckBox.Size = New System.Drawing.Size(252, 17)
        Me.saveTransactionLogCheckBox.TabIndex = 58
        Me.saveTransactionLogCheckBox.Text = "Резервировать журнал транзакций каждые:"
        Me.saveTransactionLogCheckBox.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.planScheduleControl)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 182)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(523, 78)
        Me.GroupBox1.TabIndex = 76
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Расписание резервного копирования базы"
        '
        'planScheduleControl
        '
        Me.planScheduleControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.planScheduleControl.EditorTitle = "Расписание резервного копирования базы"
        Me.planScheduleControl.Location = New System.Drawing.Point(3, 16)
        Me.planScheduleControl.Name = "planScheduleControl"
        Me.planScheduleControl.Size = New System.Drawing.Size(517, 59)
        Me.planScheduleControl.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.daysForRemoveOldBakNumericUpDown)
        Me.GroupBox2.Controls.Add(Me.deleteOldBakCheckBox)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.saveTransactionLogCheckBox)
        Me.GroupBox2.Controls.Add(Me.transactionLogPeriodNumericUpDown)
        Me.GroupBox2.Location = New System.Drawing.Point(9, 261)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(523, 81)
        Me.GroupBox2.TabIndex = 77
        Me.GroupBox2.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(311, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(37, 13)
        Me.Label1.TabIndex = 72
        Me.Label1.Text = "минут"
        '
        'copyBakTrnCheckBox
        '
        Me.copyBakTrnCheckBox.AutoSize = True
        Me.copyBakTrnCheckBox.Location = New System.Drawing.Point(12, 146)
        Me.copyBakTrnCheckBox.Name = "copyBakTrnCheckBox"
        Me.copyBakTrnCheckBox.Size = New System.Drawing.Size(185, 30)
        Me.copyBakTrnCheckBox.TabIndex = 79
        Me.copyBakTrnCheckBox.Text = "Дублировать резервные копии" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "и журналы транзакций:"
        Me.copyBakTrnCheckBox.UseVisualStyleBackColor = True
        '
        'pathCopyBakTrnTextBox
        '
        Me.pathCopyBakTrnTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.pathCopyBakTrnTextBox.Enabled = False
        Me.pathCopyBakTrnTextBox.Location = New System.Drawing.Point(208, 144)
        Me.pathCopyBakTrnTextBox.Name = "pathCopyBakTrnTextBox"
        Me.pathCopyBakTrnTextBox.ReadOnly = True
        Me.pathCopyBakTrnTextBox.Size = New System.Drawing.Size(275, 20)
        Me.pathCopyBakTrnTextBox.TabIndex = 4
        Me.pathCopyBakTrnTextBox.Tag = "9"
        '
        'browseDirectoryForCopyBakTrnButton
        '
        Me.browseDirectoryForCopyBakTrnButton.BackColor = System.Drawing.SystemColors.Control
        Me.browseDirectoryForCopyBakTrnButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.browseDirectoryForCopyBakTrnButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.browseDirectoryForCopyBakTrnButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.browseDirectoryForCopyBakTrnButton.Location = New System.Drawing.Point(489, 143)
        Me.browseDirectoryForCopyBakTrnButton.Name = "browseDirectoryForCopyBakTrnButton"
        Me.browseDirectoryForCopyBakTrnButton.Size = New System.Drawing.Size(37, 23)
        Me.browseDirectoryForCopyBakTrnButton.TabIndex = 5
        Me.browseDirectoryForCopyBakTrnButton.Text = "..."
        Me.browseDirectoryForCopyBakTrnButton.UseVisualStyleBackColor = True
        '
        'PlanForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 393)
        Me.ControlBox = False
        Me.Controls.Add(Me.copyBakTrnCheckBox)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.namePlanTextBox)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.pathCopyBakTrnTextBox)
        Me.Controls.Add(Me.directoryForBakTextBox)
        Me.Controls.Add(Me.browseDirectoryForCopyBakTrnButton)
        Me.Controls.Add(Me.browseDirectoryForBakButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.databaseNameComboBox)
        Me.Controls.Add(Me.cancelEditButton)
        Me.Controls.Add(Me.createOrChangeButton)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "PlanForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Резервное копирование: новая задача"
        Me.TransparencyKey = System.Drawing.Color.NavajoWhite
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.daysForRemoveOldBakNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.transactionLogPeriodNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents createOrChangeButton As System.Windows.Forms.Button
    Friend WithEvents cancelEditButton As System.Windows.Forms.Button
    Friend WithEvents databaseNameComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents browseDirectoryForBakButton As System.Windows.Forms.Button
    Friend WithEvents directoryForBakTextBox As System.Windows.Forms.TextBox
    Friend WithEvents deleteOldBakCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents daysForRemoveOldBakNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents namePlanTextBox As System.Windows.Forms.TextBox
    Friend WithEvents transactionLogPeriodNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents saveTransactionLogCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents zag As System.Windows.Forms.Label
    Friend WithEvents planScheduleControl As GaldaTix.Controls.ScheduleEditor.ScheduleControl
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents backupPathFolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents copyBakTrnCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents pathCopyBakTrnTextBox As System.Windows.Forms.TextBox
    Friend WithEvents browseDirectoryForCopyBakTrnButton As System.Windows.Forms.Button
End Class
