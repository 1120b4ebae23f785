<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DetachDbForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DetachDbForm))
        Dim DataGridViewCellStyle126 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle127 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle128 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.connectionsContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.sendMessageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.disconnectUserToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.detachDatabaseButton = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.resetAllConnectionsButton = New System.Windows.Forms.Button()
        Me.connectionsDataGridView = New System.Windows.Forms.DataGridView()
        Me.name_pc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.name_user = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.path_bc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.detachGroupBox = New System.Windows.Forms.GroupBox()
        Me.connectionCountLabel = New System.Windows.Forms.Label()
        Me.readyDetachStateLabel = New System.Windows.Forms.Label()
        Me.connectionsContextMenuStrip.SuspendLayout()
        CType(Me.connectionsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.detachGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'connectionsContextMenuStrip
        '
        Me.connectionsContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sendMessageToolStripMenuItem, Me.disconnectUserToolStripMenuItem})
        Me.connectionsContextMenuStrip.Name = "menu"
        Me.connectionsContextMenuStrip.Size = New System.Drawing.Size(215, 48)
        '
        'sendMessageToolStripMenuItem
        '
        Me.sendMessageToolStripMenuItem.Name = "sendMessageToolStripMenuItem"
        Me.sendMessageToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.sendMessageToolStripMenuItem.Text = "Послать сообщение"
        '
        'disconnectUserToolStripMenuItem
        '
        Me.disconnectUserToolStripMenuItem.Name = "disconnectUserToolStripMenuItem"
        Me.disconnectUserToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.disconnectUserToolStripMenuItem.Text = "Отключить пользователя"
        '
        'detachDatabaseButton
        '
        Me.detachDatabaseButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.detachDatabaseButton.BackColor = System.Drawing.SystemColors.Control
        Me.detachDatabaseButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.detachDatabaseButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.detachDatabaseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.detachDatabaseButton.Location = New System.Drawing.Point(451, 511)
        Me.detachDatabaseButton.Name = "detachDatabaseButton"
        Me.detachDatabaseButton.Size = New System.Drawing.Size(81, 23)
        Me.detachDatabaseButton.TabIndex = 5
        Me.detachDatabaseButton.Text = "Отключить"
        Me.detachDatabaseButton.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BackgroundImage = CType(resources.GetObject("Panel2.BackgroundImage"), System.Drawing.Image)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(544, 60)
        Me.Panel2.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(208, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Подключений, использующих эту базу: "
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 384)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(53, 13)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "СТАТУС:"
        '
        'resetAllConnectionsButton
        '
        Me.resetAllConnectionsButton.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.resetAllConnectionsButton.BackColor = System.Drawing.SystemColors.Control
        Me.resetAllConnectionsButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.resetAllConnectionsButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.resetAllConnectionsButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.resetAllConnectionsButton.Location = New System.Drawing.Point(447, 11)
        Me.resetAllConnectionsButton.Name = "resetAllConnectionsButton"
        Me.resetAllConnectionsButton.Size = New System.Drawing.Size(81, 23)
        Me.resetAllConnectionsButton.TabIndex = 3
        Me.resetAllConnectionsButton.Text = "Сбросить все"
        Me.resetAllConnectionsButton.UseVisualStyleBackColor = True
        '
        'connectionsDataGridView
        '
        Me.connectionsDataGridView.AllowUserToAddRows = False
        Me.connectionsDataGridView.AllowUserToDeleteRows = False
        Me.connectionsDataGridView.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle126.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle126.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle126.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle126.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle126.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle126.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle126.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.connectionsDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle126
        Me.connectionsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.connectionsDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.name_pc, Me.name_user, Me.path_bc})
        Me.connectionsDataGridView.ContextMenuStrip = Me.connectionsContextMenuStrip
        DataGridViewCellStyle127.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle127.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle127.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle127.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle127.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle127.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle127.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.connectionsDataGridView.DefaultCellStyle = DataGridViewCellStyle127
        Me.connectionsDataGridView.Location = New System.Drawing.Point(6, 40)
        Me.connectionsDataGridView.MultiSelect = False
        Me.connectionsDataGridView.Name = "connectionsDataGridView"
        Me.connectionsDataGridView.ReadOnly = True
        DataGridViewCellStyle128.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle128.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle128.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle128.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle128.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle128.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle128.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.connectionsDataGridView.RowHeadersDefaultCellStyle = DataGridViewCellStyle128
        Me.connectionsDataGridView.RowHeadersVisible = False
        Me.connectionsDataGridView.RowTemplate.Height = 18
        Me.connectionsDataGridView.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.connectionsDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.connectionsDataGridView.Size = New System.Drawing.Size(515, 341)
        Me.connectionsDataGridView.TabIndex = 4
        '
        'name_pc
        '
        Me.name_pc.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.name_pc.FillWeight = 180.0!
        Me.name_pc.HeaderText = "Имя компьютера"
        Me.name_pc.Name = "name_pc"
        Me.name_pc.ReadOnly = True
        Me.name_pc.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.name_pc.Width = 180
        '
        'name_user
        '
        Me.name_user.FillWeight = 180.0!
        Me.name_user.HeaderText = "Имя пользователя"
        Me.name_user.Name = "name_user"
        Me.name_user.ReadOnly = True
        Me.name_user.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.name_user.Width = 180
        '
        'path_bc
        '
        Me.path_bc.FillWeight = 150.0!
        Me.path_bc.HeaderText = "Время входа"
        Me.path_bc.Name = "path_bc"
        Me.path_bc.ReadOnly = True
        Me.path_bc.Width = 150
        '
        'detachGroupBox
        '
        Me.detachGroupBox.Controls.Add(Me.connectionCountLabel)
        Me.detachGroupBox.Controls.Add(Me.readyDetachStateLabel)
        Me.detachGroupBox.Controls.Add(Me.Label3)
        Me.detachGroupBox.Controls.Add(Me.connectionsDataGridView)
        Me.detachGroupBox.Controls.Add(Me.resetAllConnectionsButton)
        Me.detachGroupBox.Controls.Add(Me.Label5)
        Me.detachGroupBox.ForeColor = System.Drawing.Color.Black
        Me.detachGroupBox.Location = New System.Drawing.Point(4, 66)
        Me.detachGroupBox.Name = "detachGroupBox"
        Me.detachGroupBox.Size = New System.Drawing.Size(528, 400)
        Me.detachGroupBox.TabIndex = 10
        Me.detachGroupBox.TabStop = False
        Me.detachGroupBox.Text = "Статус базы"
        '
        'connectionCountLabel
        '
        Me.connectionCountLabel.AutoSize = True
        Me.connectionCountLabel.Location = New System.Drawing.Point(211, 16)
        Me.connectionCountLabel.Name = "connectionCountLabel"
        Me.connectionCountLabel.Size = New System.Drawing.Size(39, 13)
        Me.connectionCountLabel.TabIndex = 6
        Me.connectionCountLabel.Text = "Label6"
        '
        'readyDetachStateLabel
        '
        Me.readyDetachStateLabel.AutoSize = True
        Me.readyDetachStateLabel.Location = New System.Drawing.Point(58, 384)
        Me.readyDetachStateLabel.Name = "readyDetachStateLabel"
        Me.readyDetachStateLabel.Size = New System.Drawing.Size(39, 13)
        Me.readyDetachStateLabel.TabIndex = 5
        Me.readyDetachStateLabel.Text = "Label2"
        '
        'DetachDbForm
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.detachDatabaseButton)
        Me.Controls.Add(Me.detachGroupBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "DetachDbForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Отключение базы"
        Me.connectionsContextMenuStrip.ResumeLayout(False)
        CType(Me.connectionsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.detachGroupBox.ResumeLayout(False)
        Me.detachGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents detachDatabaseButton As System.Windows.Forms.Button
    Friend WithEvents connectionsContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents sendMessageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents disconnectUserToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents resetAllConnectionsButton As System.Windows.Forms.Button
    Friend WithEvents connectionsDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents detachGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents readyDetachStateLabel As System.Windows.Forms.Label
    Friend WithEvents connectionCountLabel As System.Windows.Forms.Label
    Friend WithEvents name_pc As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents name_user As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents path_bc As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
