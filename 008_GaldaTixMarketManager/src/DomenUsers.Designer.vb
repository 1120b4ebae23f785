<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DomenUsers
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DomenUsers))
        Me.addButton = New System.Windows.Forms.Button
        Me.usersDataGridView = New System.Windows.Forms.DataGridView
        Me.userNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Description = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.domensComboBox = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.closeButton = New System.Windows.Forms.Button
        CType(Me.usersDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'addButton
        '
        Me.addButton.BackColor = System.Drawing.SystemColors.Control
        Me.addButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.addButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.addButton.Location = New System.Drawing.Point(346, 353)
        Me.addButton.Name = "addButton"
        Me.addButton.Size = New System.Drawing.Size(75, 23)
        Me.addButton.TabIndex = 0
        Me.addButton.Text = "Добавить"
        Me.addButton.UseVisualStyleBackColor = True
        '
        'usersDataGridView
        '
        Me.usersDataGridView.AllowUserToAddRows = False
        Me.usersDataGridView.AllowUserToDeleteRows = False
        Me.usersDataGridView.AllowUserToResizeRows = False
        Me.usersDataGridView.BackgroundColor = System.Drawing.Color.White
        Me.usersDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.usersDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.userNameColumn, Me.Description})
        Me.usersDataGridView.Location = New System.Drawing.Point(15, 95)
        Me.usersDataGridView.Name = "usersDataGridView"
        Me.usersDataGridView.ReadOnly = True
        Me.usersDataGridView.RowHeadersVisible = False
        Me.usersDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.usersDataGridView.Size = New System.Drawing.Size(487, 252)
        Me.usersDataGridView.TabIndex = 1
        '
        'userNameColumn
        '
        Me.userNameColumn.HeaderText = "Пользователь"
        Me.userNameColumn.Name = "userNameColumn"
        Me.userNameColumn.ReadOnly = True
        Me.userNameColumn.Width = 200
        '
        'Description
        '
        Me.Description.HeaderText = "Описание"
        Me.Description.Name = "Description"
        Me.Description.ReadOnly = True
        Me.Description.Width = 400
        '
        'domensComboBox
        '
        Me.domensComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.domensComboBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.domensComboBox.FormattingEnabled = True
        Me.domensComboBox.Location = New System.Drawing.Point(102, 66)
        Me.domensComboBox.Name = "domensComboBox"
        Me.domensComboBox.Size = New System.Drawing.Size(173, 23)
        Me.domensComboBox.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 69)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(84, 15)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Список имен:"
        '
        'Panel2
        '
        Me.Panel2.BackgroundImage = CType(resources.GetObject("Panel2.BackgroundImage"), System.Drawing.Image)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(514, 60)
        Me.Panel2.TabIndex = 20
        '
        'closeButton
        '
        Me.closeButton.BackColor = System.Drawing.SystemColors.Control
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(427, 353)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(75, 23)
        Me.closeButton.TabIndex = 21
        Me.closeButton.Text = "Отмена"
        Me.closeButton.UseVisualStyleBackColor = True
        '
        'DomenUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(514, 388)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.domensComboBox)
        Me.Controls.Add(Me.usersDataGridView)
        Me.Controls.Add(Me.addButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DomenUsers"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Пользователи домена или компьютера"
        CType(Me.usersDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents addButton As System.Windows.Forms.Button
    Friend WithEvents usersDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents domensComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents closeButton As System.Windows.Forms.Button
    Friend WithEvents userNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Description As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
