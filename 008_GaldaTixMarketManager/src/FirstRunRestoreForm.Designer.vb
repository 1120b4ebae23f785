<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FirstRunRestoreForm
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FirstRunRestoreForm))
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.grvFoundBases = New System.Windows.Forms.DataGridView()
        Me.Column8 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.Column1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.Column9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.trvFoldersChoose = New FSTreeView.FSTreeView()
        Me.btnRestore = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.fileTypeImages = New System.Windows.Forms.ImageList(Me.components)
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.prbProgress = New System.Windows.Forms.ProgressBar()
        Me.bwBakFileSearch = New System.ComponentModel.BackgroundWorker()
        Me.bwRestoreBakFiles = New System.ComponentModel.BackgroundWorker()
        Me.checkImages = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.grvFoundBases, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.BackColor = System.Drawing.SystemColors.Control
        Me.btnExit.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnExit.Location = New System.Drawing.Point(674, 501)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(90, 23)
        Me.btnExit.TabIndex = 0
        Me.btnExit.Text = "Выход"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnSearch
        '
        Me.btnSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearch.BackColor = System.Drawing.SystemColors.Control
        Me.btnSearch.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSearch.Location = New System.Drawing.Point(482, 501)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(90, 23)
        Me.btnSearch.TabIndex = 2
        Me.btnSearch.Text = "Искать"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(98, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Выбор каталогов:"
        '
        'ToolTip1
        '
        Me.ToolTip1.StripAmpersands = True
        '
        'grvFoundBases
        '
        Me.grvFoundBases.AllowUserToAddRows = False
        Me.grvFoundBases.AllowUserToDeleteRows = False
        Me.grvFoundBases.AllowUserToResizeRows = False
        Me.grvFoundBases.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grvFoundBases.ColumnHeadersHeight = 21
        Me.grvFoundBases.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grvFoundBases.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column8, Me.Column1, Me.Column3, Me.Column9, Me.Column4, Me.Column2, Me.Column5, Me.Column6, Me.Column7, Me.Column10, Me.Column11})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grvFoundBases.DefaultCellStyle = DataGridViewCellStyle1
        Me.grvFoundBases.Location = New System.Drawing.Point(246, 25)
        Me.grvFoundBases.MultiSelect = False
        Me.grvFoundBases.Name = "grvFoundBases"
        Me.grvFoundBases.RowHeadersVisible = False
        Me.grvFoundBases.RowHeadersWidth = 20
        Me.grvFoundBases.RowTemplate.Height = 19
        Me.grvFoundBases.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grvFoundBases.Size = New System.Drawing.Size(518, 470)
        Me.grvFoundBases.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.grvFoundBases, "Список найденных" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "резервных копий" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'Column8
        '
        Me.Column8.HeaderText = ""
        Me.Column8.Name = "Column8"
        Me.Column8.ReadOnly = True
        Me.Column8.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column8.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Column8.Width = 20
        '
        'Column1
        '
        Me.Column1.HeaderText = "Восстановить"
        Me.Column1.Name = "Column1"
        Me.Column1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column1.Width = 85
        '
        'Column3
        '
        Me.Column3.HeaderText = "Тип"
        Me.Column3.ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Zoom
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        Me.Column3.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Column3.Width = 60
        '
        'Column9
        '
        Me.Column9.HeaderText = "Имя базы данных"
        Me.Column9.Name = "Column9"
        '
        'Column4
        '
        Me.Column4.HeaderText = "Время"
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        '
        'Column2
        '
        Me.Column2.HeaderText = "Файл"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        Me.Column2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column5
        '
        Me.Column5.HeaderText = "Размер"
        Me.Column5.Name = "Column5"
        Me.Column5.ReadOnly = True
        '
        'Column6
        '
        Me.Column6.HeaderText = "Первая транзакция"
        Me.Column6.Name = "Column6"
        Me.Column6.ReadOnly = True
        '
        'Column7
        '
        Me.Column7.HeaderText = "Последняя транзакция"
        Me.Column7.Name = "Column7"
        Me.Column7.ReadOnly = True
        '
        'Column10
        '
        Me.Column10.HeaderText = "Файл данных"
        Me.Column10.Name = "Column10"
        '
        'Column11
        '
        Me.Column11.HeaderText = "Файл транзакций"
        Me.Column11.Name = "Column11"
        '
        'trvFoldersChoose
        '
        Me.trvFoldersChoose.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.trvFoldersChoose.Location = New System.Drawing.Point(12, 25)
        Me.trvFoldersChoose.Name = "trvFoldersChoose"
        Me.trvFoldersChoose.Size = New System.Drawing.Size(228, 470)
        Me.trvFoldersChoose.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.trvFoldersChoose, "Выбор предполагаемых каталогов" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "для поиска резервных копий" & _
                " для восстановления")
        '
        'btnRestore
        '
        Me.btnRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRestore.BackColor = System.Drawing.SystemColors.Control
        Me.btnRestore.Enabled = False
        Me.btnRestore.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnRestore.Location = New System.Drawing.Point(578, 501)
        Me.btnRestore.Name = "btnRestore"
        Me.btnRestore.Size = New System.Drawing.Size(90, 23)
        Me.btnRestore.TabIndex = 2
        Me.btnRestore.Text = "Восстановить"
        Me.btnRestore.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(243, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Найденные резервные копии:"
        '
        'fileTypeImages
        '
        Me.fileTypeImages.ImageStream = CType(resources.GetObject("fileTypeImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.fileTypeImages.TransparentColor = System.Drawing.Color.Transparent
        Me.fileTypeImages.Images.SetKeyName(0, "file_type_bak.png")
        Me.fileTypeImages.Images.SetKeyName(1, "file_type_trn.png")
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Location = New System.Drawing.Point(12, 506)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(130, 13)
        Me.lblStatus.TabIndex = 6
        '
        'prbProgress
        '
        Me.prbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prbProgress.Location = New System.Drawing.Point(148, 501)
        Me.prbProgress.Name = "prbProgress"
        Me.prbProgress.Size = New System.Drawing.Size(316, 23)
        Me.prbProgress.Step = 1
        Me.prbProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prbProgress.TabIndex = 7
        Me.prbProgress.Visible = False
        '
        'bwBakFileSearch
        '
        Me.bwBakFileSearch.WorkerSupportsCancellation = True
        '
        'bwRestoreBakFiles
        '
        Me.bwRestoreBakFiles.WorkerReportsProgress = True
        Me.bwRestoreBakFiles.WorkerSupportsCancellation = True
        '
        'checkImages
        '
        Me.checkImages.ImageStream = CType(resources.GetObject("checkImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.checkImages.TransparentColor = System.Drawing.Color.Transparent
        Me.checkImages.Images.SetKeyName(0, "none.png")
        Me.checkImages.Images.SetKeyName(1, "checked.png")
        '
        'FirstRunRestoreForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(776, 536)
        Me.Controls.Add(Me.prbProgress)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.grvFoundBases)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnRestore)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.trvFoldersChoose)
        Me.Controls.Add(Me.btnExit)
        Me.Name = "FirstRunRestoreForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Маркет менеджер - Поиск и восстановление баз"
        CType(Me.grvFoundBases, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents trvFoldersChoose As FSTreeView.FSTreeView
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents grvFoundBases As System.Windows.Forms.DataGridView
    Friend WithEvents btnRestore As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents fileTypeImages As System.Windows.Forms.ImageList
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents bwBakFileSearch As System.ComponentModel.BackgroundWorker
    Friend WithEvents bwRestoreBakFiles As System.ComponentModel.BackgroundWorker
    Friend WithEvents checkImages As System.Windows.Forms.ImageList
    Friend WithEvents Column8 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Column9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column11 As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
