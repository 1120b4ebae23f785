<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AttachDbForm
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AttachDbForm))
        Me.txtMdfFileName = New System.Windows.Forms.TextBox
        Me.gridMdfLdf = New System.Windows.Forms.DataGridView
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtBaseName = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnOpenMdfFile = New System.Windows.Forms.Button
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.btnDone = New System.Windows.Forms.Button
        Me.ofdMdfFile = New System.Windows.Forms.OpenFileDialog
        CType(Me.gridMdfLdf, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtMdfFileName
        '
        Me.txtMdfFileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtMdfFileName.Location = New System.Drawing.Point(188, 66)
        Me.txtMdfFileName.Name = "txtMdfFileName"
        Me.txtMdfFileName.ReadOnly = True
        Me.txtMdfFileName.Size = New System.Drawing.Size(298, 20)
        Me.txtMdfFileName.TabIndex = 0
        '
        'gridMdfLdf
        '
        Me.gridMdfLdf.AllowUserToAddRows = False
        Me.gridMdfLdf.AllowUserToDeleteRows = False
        Me.gridMdfLdf.AllowUserToResizeRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gridMdfLdf.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.gridMdfLdf.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gridMdfLdf.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column6, Me.Column7})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gridMdfLdf.DefaultCellStyle = DataGridViewCellStyle2
        Me.gridMdfLdf.Location = New System.Drawing.Point(12, 92)
        Me.gridMdfLdf.Name = "gridMdfLdf"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gridMdfLdf.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.gridMdfLdf.RowHeadersVisible = False
        Me.gridMdfLdf.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gridMdfLdf.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gridMdfLdf.Size = New System.Drawing.Size(520, 331)
        Me.gridMdfLdf.TabIndex = 2
        '
        'Column6
        '
        Me.Column6.FillWeight = 195.0!
        Me.Column6.HeaderText = "Имя файла"
        Me.Column6.Name = "Column6"
        Me.Column6.ReadOnly = True
        Me.Column6.Width = 195
        '
        'Column7
        '
        Me.Column7.HeaderText = "Размещение файла"
        Me.Column7.Name = "Column7"
        Me.Column7.ReadOnly = True
        Me.Column7.Width = 320
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 432)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(150, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Присоединить под именем: "
        '
        'txtBaseName
        '
        Me.txtBaseName.Location = New System.Drawing.Point(188, 429)
        Me.txtBaseName.Name = "txtBaseName"
        Me.txtBaseName.Size = New System.Drawing.Size(344, 20)
        Me.txtBaseName.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 69)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(170, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Файл .MDF для присоединения:"
        '
        'btnOpenMdfFile
        '
        Me.btnOpenMdfFile.BackColor = System.Drawing.SystemColors.Control
        Me.btnOpenMdfFile.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnOpenMdfFile.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnOpenMdfFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOpenMdfFile.Location = New System.Drawing.Point(492, 65)
        Me.btnOpenMdfFile.Name = "btnOpenMdfFile"
        Me.btnOpenMdfFile.Size = New System.Drawing.Size(40, 20)
        Me.btnOpenMdfFile.TabIndex = 1
        Me.btnOpenMdfFile.Text = "..."
        Me.btnOpenMdfFile.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.BackgroundImage = CType(resources.GetObject("Panel2.BackgroundImage"), System.Drawing.Image)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(544, 60)
        Me.Panel2.TabIndex = 18
        '
        'btnDone
        '
        Me.btnDone.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnDone.BackColor = System.Drawing.SystemColors.Control
        Me.btnDone.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnDone.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnDone.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDone.Location = New System.Drawing.Point(457, 511)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(75, 23)
        Me.btnDone.TabIndex = 4
        Me.btnDone.Text = "Готово"
        Me.btnDone.UseVisualStyleBackColor = True
        '
        'ofdMdfFile
        '
        Me.ofdMdfFile.DefaultExt = "mdf"
        Me.ofdMdfFile.Filter = "Файл базы данных (*.mdf)|*.mdf"
        '
        'AttachDbForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.btnDone)
        Me.Controls.Add(Me.btnOpenMdfFile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtBaseName)
        Me.Controls.Add(Me.gridMdfLdf)
        Me.Controls.Add(Me.txtMdfFileName)
        Me.Controls.Add(Me.Label3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "AttachDbForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Подключение базы"
        CType(Me.gridMdfLdf, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtMdfFileName As System.Windows.Forms.TextBox
    Friend WithEvents gridMdfLdf As System.Windows.Forms.DataGridView
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtBaseName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnOpenMdfFile As System.Windows.Forms.Button
    Friend WithEvents btnDone As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ofdMdfFile As System.Windows.Forms.OpenFileDialog
End Class
