<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServicesForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.servicesListView = New System.Windows.Forms.ListView
        Me.nameColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.stateColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.startTypeColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.descriptionColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.serviceContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.startServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.stopServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.restartServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.refreshServicesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator
        Me.propertiesServiceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.startServiceButton = New System.Windows.Forms.Button
        Me.stopServiceButton = New System.Windows.Forms.Button
        Me.restartServiceButton = New System.Windows.Forms.Button
        Me.servicesTabControl = New System.Windows.Forms.TabControl
        Me.servicesTabPage = New System.Windows.Forms.TabPage
        Me.eventsTabPage = New System.Windows.Forms.TabPage
        Me.eventsDataGridView = New System.Windows.Forms.DataGridView
        Me.eventContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.refreshEventsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator
        Me.eventPropertiesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.servicesEventLog = New System.Diagnostics.EventLog
        Me.serviceContextMenuStrip.SuspendLayout()
        Me.servicesTabControl.SuspendLayout()
        Me.servicesTabPage.SuspendLayout()
        Me.eventsTabPage.SuspendLayout()
        CType(Me.eventsDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.eventContextMenuStrip.SuspendLayout()
        CType(Me.servicesEventLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BackgroundImage = My.Resources.Resources.servicesf
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(544, 60)
        Me.Panel1.TabIndex = 0
        '
        'servicesListView
        '
        Me.servicesListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.nameColumnHeader, Me.stateColumnHeader, Me.startTypeColumnHeader, Me.descriptionColumnHeader})
        Me.servicesListView.ContextMenuStrip = Me.serviceContextMenuStrip
        Me.servicesListView.FullRowSelect = True
        Me.servicesListView.HideSelection = False
        Me.servicesListView.Location = New System.Drawing.Point(6, 6)
        Me.servicesListView.MultiSelect = False
        Me.servicesListView.Name = "servicesListView"
        Me.servicesListView.Size = New System.Drawing.Size(524, 401)
        Me.servicesListView.TabIndex = 1
        Me.servicesListView.UseCompatibleStateImageBehavior = False
        Me.servicesListView.View = System.Windows.Forms.View.Details
        '
        'nameColumnHeader
        '
        Me.nameColumnHeader.Text = "Имя"
        Me.nameColumnHeader.Width = 129
        '
        'stateColumnHeader
        '
        Me.stateColumnHeader.Text = "Состояние"
        Me.stateColumnHeader.Width = 97
        '
        'startTypeColumnHeader
        '
        Me.startTypeColumnHeader.Text = "Тип запуска"
        Me.startTypeColumnHeader.Width = 113
        '
        'descriptionColumnHeader
        '
        Me.descriptionColumnHeader.Text = "Описание"
        Me.descriptionColumnHeader.Width = 116
        '
        'serviceContextMenuStrip
        '
        Me.serviceContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.startServiceToolStripMenuItem, Me.stopServiceToolStripMenuItem, Me.restartServiceToolStripMenuItem, Me.ToolStripMenuItem1, Me.refreshServicesToolStripMenuItem, Me.ToolStripMenuItem2, Me.propertiesServiceToolStripMenuItem})
        Me.serviceContextMenuStrip.Name = "serviceContextMenuStrip"
        Me.serviceContextMenuStrip.Size = New System.Drawing.Size(156, 126)
        '
        'startServiceToolStripMenuItem
        '
        Me.startServiceToolStripMenuItem.Image = My.Resources.Resources.PlayHS
        Me.startServiceToolStripMenuItem.Name = "startServiceToolStripMenuItem"
        Me.startServiceToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.startServiceToolStripMenuItem.Text = "Пуск"
        '
        'stopServiceToolStripMenuItem
        '
        Me.stopServiceToolStripMenuItem.Image = My.Resources.Resources.StopHS
        Me.stopServiceToolStripMenuItem.Name = "stopServiceToolStripMenuItem"
        Me.stopServiceToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.stopServiceToolStripMenuItem.Text = "Стоп"
        '
        'restartServiceToolStripMenuItem
        '
        Me.restartServiceToolStripMenuItem.Image = My.Resources.Resources.RestartHS
        Me.restartServiceToolStripMenuItem.Name = "restartServiceToolStripMenuItem"
        Me.restartServiceToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.restartServiceToolStripMenuItem.Text = "Перезапустить"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(152, 6)
        '
        'refreshServicesToolStripMenuItem
        '
        Me.refreshServicesToolStripMenuItem.Image = My.Resources.Resources.Refresh
        Me.refreshServicesToolStripMenuItem.Name = "refreshServicesToolStripMenuItem"
        Me.refreshServicesToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.refreshServicesToolStripMenuItem.Text = "Обновить"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(152, 6)
        '
        'propertiesServiceToolStripMenuItem
        '
        Me.propertiesServiceToolStripMenuItem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.propertiesServiceToolStripMenuItem.Image = My.Resources.Resources.PropertiesHS
        Me.propertiesServiceToolStripMenuItem.Name = "propertiesServiceToolStripMenuItem"
        Me.propertiesServiceToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.propertiesServiceToolStripMenuItem.Text = "Свойства"
        '
        'startServiceButton
        '
        Me.startServiceButton.BackColor = System.Drawing.SystemColors.Control
        Me.startServiceButton.Location = New System.Drawing.Point(76, 413)
        Me.startServiceButton.Name = "startServiceButton"
        Me.startServiceButton.Size = New System.Drawing.Size(124, 23)
        Me.startServiceButton.TabIndex = 2
        Me.startServiceButton.Text = "Запуск службы"
        Me.startServiceButton.UseVisualStyleBackColor = True
        '
        'stopServiceButton
        '
        Me.stopServiceButton.BackColor = System.Drawing.SystemColors.Control
        Me.stopServiceButton.Location = New System.Drawing.Point(206, 413)
        Me.stopServiceButton.Name = "stopServiceButton"
        Me.stopServiceButton.Size = New System.Drawing.Size(124, 23)
        Me.stopServiceButton.TabIndex = 2
        Me.stopServiceButton.Text = "Остановка службы"
        Me.stopServiceButton.UseVisualStyleBackColor = True
        '
        'restartServiceButton
        '
        Me.restartServiceButton.BackColor = System.Drawing.SystemColors.Control
        Me.restartServiceButton.Location = New System.Drawing.Point(336, 413)
        Me.restartServiceButton.Name = "restartServiceButton"
        Me.restartServiceButton.Size = New System.Drawing.Size(124, 23)
        Me.restartServiceButton.TabIndex = 2
        Me.restartServiceButton.Text = "Перезапуск службы"
        Me.restartServiceButton.UseVisualStyleBackColor = True
        '
        'servicesTabControl
        '
        Me.servicesTabControl.Controls.Add(Me.servicesTabPage)
        Me.servicesTabControl.Controls.Add(Me.eventsTabPage)
        Me.servicesTabControl.Location = New System.Drawing.Point(0, 66)
        Me.servicesTabControl.Name = "servicesTabControl"
        Me.servicesTabControl.SelectedIndex = 0
        Me.servicesTabControl.Size = New System.Drawing.Size(544, 468)
        Me.servicesTabControl.TabIndex = 3
        '
        'servicesTabPage
        '
        Me.servicesTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.servicesTabPage.Controls.Add(Me.servicesListView)
        Me.servicesTabPage.Controls.Add(Me.startServiceButton)
        Me.servicesTabPage.Controls.Add(Me.stopServiceButton)
        Me.servicesTabPage.Controls.Add(Me.restartServiceButton)
        Me.servicesTabPage.Location = New System.Drawing.Point(4, 22)
        Me.servicesTabPage.Name = "servicesTabPage"
        Me.servicesTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.servicesTabPage.Size = New System.Drawing.Size(536, 442)
        Me.servicesTabPage.TabIndex = 0
        Me.servicesTabPage.Text = "Службы"
        '
        'eventsTabPage
        '
        Me.eventsTabPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.eventsTabPage.Controls.Add(Me.eventsDataGridView)
        Me.eventsTabPage.Location = New System.Drawing.Point(4, 22)
        Me.eventsTabPage.Name = "eventsTabPage"
        Me.eventsTabPage.Padding = New System.Windows.Forms.Padding(3)
        Me.eventsTabPage.Size = New System.Drawing.Size(536, 442)
        Me.eventsTabPage.TabIndex = 1
        Me.eventsTabPage.Text = "События"
        '
        'eventsDataGridView
        '
        Me.eventsDataGridView.AllowUserToAddRows = False
        Me.eventsDataGridView.AllowUserToDeleteRows = False
        Me.eventsDataGridView.AllowUserToResizeRows = False
        Me.eventsDataGridView.BackgroundColor = System.Drawing.SystemColors.Window
        Me.eventsDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.eventsDataGridView.ContextMenuStrip = Me.eventContextMenuStrip
        Me.eventsDataGridView.Location = New System.Drawing.Point(6, 6)
        Me.eventsDataGridView.MultiSelect = False
        Me.eventsDataGridView.Name = "eventsDataGridView"
        Me.eventsDataGridView.ReadOnly = True
        Me.eventsDataGridView.RowHeadersVisible = False
        Me.eventsDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.eventsDataGridView.Size = New System.Drawing.Size(524, 430)
        Me.eventsDataGridView.TabIndex = 0
        '
        'eventContextMenuStrip
        '
        Me.eventContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.refreshEventsToolStripMenuItem, Me.ToolStripMenuItem3, Me.eventPropertiesToolStripMenuItem})
        Me.eventContextMenuStrip.Name = "eventContextMenuStrip"
        Me.eventContextMenuStrip.Size = New System.Drawing.Size(129, 54)
        '
        'refreshEventsToolStripMenuItem
        '
        Me.refreshEventsToolStripMenuItem.Image = My.Resources.Resources.Refresh
        Me.refreshEventsToolStripMenuItem.Name = "refreshEventsToolStripMenuItem"
        Me.refreshEventsToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.refreshEventsToolStripMenuItem.Text = "Обновить"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(125, 6)
        '
        'eventPropertiesToolStripMenuItem
        '
        Me.eventPropertiesToolStripMenuItem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.eventPropertiesToolStripMenuItem.Image = My.Resources.Resources.PropertiesHS
        Me.eventPropertiesToolStripMenuItem.Name = "eventPropertiesToolStripMenuItem"
        Me.eventPropertiesToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.eventPropertiesToolStripMenuItem.Text = "Свойства"
        '
        'servicesEventLog
        '
        Me.servicesEventLog.Log = "Application"
        Me.servicesEventLog.SynchronizingObject = Me
        '
        'ServicesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(544, 546)
        Me.ControlBox = False
        Me.Controls.Add(Me.servicesTabControl)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "ServicesForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Службы"
        Me.serviceContextMenuStrip.ResumeLayout(False)
        Me.servicesTabControl.ResumeLayout(False)
        Me.servicesTabPage.ResumeLayout(False)
        Me.eventsTabPage.ResumeLayout(False)
        CType(Me.eventsDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.eventContextMenuStrip.ResumeLayout(False)
        CType(Me.servicesEventLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents servicesListView As System.Windows.Forms.ListView
    Friend WithEvents startServiceButton As System.Windows.Forms.Button
    Friend WithEvents stopServiceButton As System.Windows.Forms.Button
    Friend WithEvents restartServiceButton As System.Windows.Forms.Button
    Friend WithEvents nameColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents stateColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents startTypeColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents serviceContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents descriptionColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents startServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents stopServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents restartServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents refreshServicesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents propertiesServiceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents servicesTabControl As System.Windows.Forms.TabControl
    Friend WithEvents servicesTabPage As System.Windows.Forms.TabPage
    Friend WithEvents eventsTabPage As System.Windows.Forms.TabPage
    Friend WithEvents eventsDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents servicesEventLog As System.Diagnostics.EventLog
    Friend WithEvents eventContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents refreshEventsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents eventPropertiesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem


End Class
