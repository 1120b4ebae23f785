<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Users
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Users))
        Me.usersDbDataGridView = New System.Windows.Forms.DataGridView()
        Me.Пользователь = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.addUserButton = New System.Windows.Forms.Button()
        Me.DirectoryEntry1 = New System.DirectoryServices.DirectoryEntry()
        Me.removeUserButton = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        CType(Me.usersDbDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'usersDbDataGridView
        '
        Me.usersDbDataGridView.AllowUserToAddRows = False
        Me.usersDbDataGridView.AllowUserToDeleteRows = False
        Me.usersDbDataGridView.AllowUserToResizeRows = False
        Me.usersDbDataGridView.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(220, 230, 220)
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.usersDbDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.usersDbDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.usersDbDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Пользователь})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.usersDbDataGridView.DefaultCellStyle = DataGridViewCellStyle2
        Me.usersDbDataGridView.Location = New System.Drawing.Point(12, 66)
        Me.usersDbDataGridView.MultiSelect = False
        Me.usersDbDataGridView.Name = "usersDbDataGridView"
        Me.usersDbDataGridView.RowHeadersVisible = False
        Me.usersDbDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.usersDbDataGridView.Size = New System.Drawing.Size(520, 439)
        Me.usersDbDataGridView.TabIndex = 0
        '
        'Пользователь
        '
        Me.Пользователь.HeaderText = "Пользователь"
        Me.Пользователь.Name = "Пользователь"
        Me.Пользователь.ReadOnly = True
        Me.Пользователь.Width = 200
        '
        'addUserButton
        '
        Me.addUserButton.BackColor = System.Drawing.SystemColors.Control
        Me.addUserButton.Location = New System.Drawing.Point(191, 511)
        Me.addUserButton.Margin = New System.Windows.Forms.Padding(3, 3, 6, 3)
        Me.addUserButton.Name = "addUserButton"
        Me.addUserButton.Size = New System.Drawing.Size(75, 23)
        Me.addUserButton.TabIndex = 1
        Me.addUserButton.Text = "Добавить"
        Me.addUserButton.UseVisualStyleBackColor = True
        '
        'removeUserButton
        '
        Me.removeUserButton.BackColor = System.Drawing.SystemColors.Control
        Me.removeUserButton.Location = New System.Drawing.Point(278, 511)
        Me.removeUserButton.Margin = New System.Windows.Forms.Padding(6, 3, 3, 3)
        Me.removeUserButton.Name = "removeUserButton"
        Me.removeUserButton.Size = New System.Drawing.Size(75, 23)
        Me.removeUserButton.TabIndex = 2
        Me.removeUserButton.Text = "Удалить"
        Me.removeUserButton.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.BackgroundImage = CType(resources.GetObject("Panel2.BackgroundImage"), System.Drawing.Image)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(544, 60)
        Me.Panel2.TabIndex = 19
        '
        'Users
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(220, 230, 220)
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.removeUserButton)
        Me.Controls.Add(Me.addUserButton)
        Me.Controls.Add(Me.usersDbDataGridView)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "Users"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Пользователи"
        CType(Me.usersDbDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents usersDbDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents addUserButton As System.Windows.Forms.Button
    Friend WithEvents DirectoryEntry1 As System.DirectoryServices.DirectoryEntry
    Friend WithEvents Пользователь As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents removeUserButton As Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
End Class
