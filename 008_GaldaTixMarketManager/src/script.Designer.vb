<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class script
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
        Me.execute = New System.Windows.Forms.Button()
        Me.Save = New System.Windows.Forms.Button()
        Me.Loads = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.querytext = New System.Windows.Forms.TextBox()
        Me.queryResults = New System.Windows.Forms.ListBox()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'execute
        '
        Me.execute.BackColor = System.Drawing.SystemColors.Control
        Me.execute.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.execute.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.execute.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.execute.Location = New System.Drawing.Point(316, 511)
        Me.execute.Name = "execute"
        Me.execute.Size = New System.Drawing.Size(75, 23)
        Me.execute.TabIndex = 5
        Me.execute.Text = "Выполнить"
        Me.execute.UseVisualStyleBackColor = True
        '
        'Save
        '
        Me.Save.BackColor = System.Drawing.SystemColors.Control
        Me.Save.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.Save.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Save.Location = New System.Drawing.Point(235, 511)
        Me.Save.Name = "Save"
        Me.Save.Size = New System.Drawing.Size(75, 23)
        Me.Save.TabIndex = 6
        Me.Save.Text = "Сохранить"
        Me.Save.UseVisualStyleBackColor = True
        '
        'Loads
        '
        Me.Loads.BackColor = System.Drawing.SystemColors.Control
        Me.Loads.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Loads.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.Loads.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Loads.Location = New System.Drawing.Point(154, 511)
        Me.Loads.Name = "Loads"
        Me.Loads.Size = New System.Drawing.Size(75, 23)
        Me.Loads.TabIndex = 4
        Me.Loads.Text = "Загрузить"
        Me.Loads.UseVisualStyleBackColor = True
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "Скрипты SQL | *.sql"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Скрипты SQL | *.sql"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BackgroundImage = My.Resources.Resources.script
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 7
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 66)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.querytext)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.queryResults)
        Me.SplitContainer1.Panel2Collapsed = True
        Me.SplitContainer1.Size = New System.Drawing.Size(544, 439)
        Me.SplitContainer1.SplitterDistance = 53
        Me.SplitContainer1.TabIndex = 10
        '
        'querytext
        '
        Me.querytext.Dock = System.Windows.Forms.DockStyle.Fill
        Me.querytext.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.querytext.Location = New System.Drawing.Point(0, 0)
        Me.querytext.MaxLength = 2147483647
        Me.querytext.Multiline = True
        Me.querytext.Name = "querytext"
        Me.querytext.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.querytext.Size = New System.Drawing.Size(544, 439)
        Me.querytext.TabIndex = 9
        Me.querytext.WordWrap = False
        '
        'queryResults
        '
        Me.queryResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.queryResults.FormattingEnabled = True
        Me.queryResults.HorizontalScrollbar = True
        Me.queryResults.Items.AddRange(New Object() {"Результаты"})
        Me.queryResults.Location = New System.Drawing.Point(0, 0)
        Me.queryResults.Name = "queryResults"
        Me.queryResults.Size = New System.Drawing.Size(544, 382)
        Me.queryResults.TabIndex = 10
        '
        'script
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.execute)
        Me.Controls.Add(Me.Save)
        Me.Controls.Add(Me.Loads)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "script"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Выполнить скрипт"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents execute As System.Windows.Forms.Button
    Friend WithEvents Save As System.Windows.Forms.Button
    Friend WithEvents Loads As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents querytext As System.Windows.Forms.TextBox
    Friend WithEvents queryResults As System.Windows.Forms.ListBox
End Class
