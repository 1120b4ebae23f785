<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BackupDbForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BackupDbForm))
        Me.txtBakFileName = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.sfdBakFileName = New System.Windows.Forms.SaveFileDialog
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnDone = New System.Windows.Forms.Button
        Me.btnBakFileNameBrowse = New System.Windows.Forms.Button
        Me.prbBak = New System.Windows.Forms.ProgressBar
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.msg = New System.Windows.Forms.Label
        Me.cbxSaveToRemovable = New System.Windows.Forms.CheckBox
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtBakFileName
        '
        Me.txtBakFileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtBakFileName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtBakFileName.Location = New System.Drawing.Point(189, 93)
        Me.txtBakFileName.Name = "txtBakFileName"
        Me.txtBakFileName.ReadOnly = True
        Me.txtBakFileName.Size = New System.Drawing.Size(297, 20)
        Me.txtBakFileName.TabIndex = 0
        Me.txtBakFileName.Tag = "9"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Label2.Location = New System.Drawing.Point(9, 96)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(174, 13)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Путь хранения резервной копии:"
        '
        'sfdBakFileName
        '
        Me.sfdBakFileName.DefaultExt = "BAK"
        Me.sfdBakFileName.Filter = "Файлы резервных копий SQL |*.BAK"
        Me.sfdBakFileName.FilterIndex = 0
        Me.sfdBakFileName.RestoreDirectory = True
        Me.sfdBakFileName.Title = "Введите имя резервной копии"
        '
        'btnCancel
        '
        Me.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(275, 511)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Отмена"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnDone
        '
        Me.btnDone.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnDone.BackColor = System.Drawing.SystemColors.Control
        Me.btnDone.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnDone.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnDone.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDone.Location = New System.Drawing.Point(194, 511)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(75, 23)
        Me.btnDone.TabIndex = 3
        Me.btnDone.Text = "Сохранить"
        Me.btnDone.UseVisualStyleBackColor = True
        '
        'btnBakFileNameBrowse
        '
        Me.btnBakFileNameBrowse.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnBakFileNameBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.btnBakFileNameBrowse.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnBakFileNameBrowse.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnBakFileNameBrowse.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnBakFileNameBrowse.Location = New System.Drawing.Point(492, 93)
        Me.btnBakFileNameBrowse.Name = "btnBakFileNameBrowse"
        Me.btnBakFileNameBrowse.Size = New System.Drawing.Size(40, 20)
        Me.btnBakFileNameBrowse.TabIndex = 1
        Me.btnBakFileNameBrowse.Text = "..."
        Me.btnBakFileNameBrowse.UseVisualStyleBackColor = True
        '
        'prbBak
        '
        Me.prbBak.Location = New System.Drawing.Point(13, 263)
        Me.prbBak.Name = "prbBak"
        Me.prbBak.Size = New System.Drawing.Size(519, 20)
        Me.prbBak.Step = 5
        Me.prbBak.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prbBak.TabIndex = 15
        Me.prbBak.Visible = False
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
        Me.Panel1.TabIndex = 16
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
        'cbxSaveToRemovable
        '
        Me.cbxSaveToRemovable.AutoSize = True
        Me.cbxSaveToRemovable.Checked = True
        Me.cbxSaveToRemovable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxSaveToRemovable.Location = New System.Drawing.Point(195, 119)
        Me.cbxSaveToRemovable.Name = "cbxSaveToRemovable"
        Me.cbxSaveToRemovable.Size = New System.Drawing.Size(256, 17)
        Me.cbxSaveToRemovable.TabIndex = 2
        Me.cbxSaveToRemovable.Text = "Предлагать сохранять на съемный носитель"
        Me.cbxSaveToRemovable.UseVisualStyleBackColor = True
        '
        'BackupDbForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.cbxSaveToRemovable)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.prbBak)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnDone)
        Me.Controls.Add(Me.txtBakFileName)
        Me.Controls.Add(Me.btnBakFileNameBrowse)
        Me.Controls.Add(Me.Label2)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BackupDbForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Сохранение базы"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtBakFileName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents sfdBakFileName As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnDone As System.Windows.Forms.Button
    Friend WithEvents btnBakFileNameBrowse As System.Windows.Forms.Button
    Friend WithEvents prbBak As System.Windows.Forms.ProgressBar
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents msg As System.Windows.Forms.Label
    Friend WithEvents cbxSaveToRemovable As System.Windows.Forms.CheckBox
End Class
