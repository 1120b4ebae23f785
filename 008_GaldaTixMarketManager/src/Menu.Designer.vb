<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class menu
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
        Me.components = New System.ComponentModel.Container
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("*", -2, -2)
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Базы данных", 3, 3, New System.Windows.Forms.TreeNode() {TreeNode1})
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Подключение базы")
        Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Восстановление базы", 7, 7)
        Dim TreeNode5 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Пользователи", 8, 8)
        Dim TreeNode6 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Планы резервирования", 9, 9)
        Dim TreeNode7 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Анализ загрузки", 8, 8)
        Dim TreeNode8 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Сервер SQL", 1, 1, New System.Windows.Forms.TreeNode() {TreeNode2, TreeNode3, TreeNode4, TreeNode5, TreeNode6, TreeNode7})
        Dim TreeNode9 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Службы", 18, 18)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(menu))
        Me.trvMenu = New System.Windows.Forms.TreeView
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider
        Me._notifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me._notifyContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ManagerMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StartMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StopMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ExitMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me._iconsState = New System.Windows.Forms.ImageList(Me.components)
        Me.UpdateStateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.UpdateBallonTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.Panel1 = New System.Windows.Forms.Panel
        Me._notifyContextMenu.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'trvMenu
        '
        Me.trvMenu.BackColor = System.Drawing.Color.White
        Me.trvMenu.ContextMenuStrip = Me.ContextMenuStrip1
        Me.trvMenu.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvMenu.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.trvMenu.FullRowSelect = True
        Me.trvMenu.HideSelection = False
        Me.trvMenu.ImageIndex = 0
        Me.trvMenu.ImageList = Me.ImageList2
        Me.trvMenu.Location = New System.Drawing.Point(0, 0)
        Me.trvMenu.Name = "trvMenu"
        TreeNode1.ImageIndex = -2
        TreeNode1.Name = "*"
        TreeNode1.SelectedImageIndex = -2
        TreeNode1.Text = "*"
        TreeNode2.ImageIndex = 3
        TreeNode2.Name = "Bases"
        TreeNode2.SelectedImageIndex = 3
        TreeNode2.StateImageKey = "(none)"
        TreeNode2.Text = "Базы данных"
        TreeNode3.Checked = True
        TreeNode3.ImageKey = "database_connect.gif"
        TreeNode3.Name = "Attach"
        TreeNode3.SelectedImageKey = "database_connect.gif"
        TreeNode3.Text = "Подключение базы"
        TreeNode4.ImageIndex = 7
        TreeNode4.Name = "Restore"
        TreeNode4.SelectedImageIndex = 7
        TreeNode4.Text = "Восстановление базы"
        TreeNode5.ImageIndex = 8
        TreeNode5.Name = "Users"
        TreeNode5.SelectedImageIndex = 8
        TreeNode5.Text = "Пользователи"
        TreeNode6.ImageIndex = 9
        TreeNode6.Name = "main"
        TreeNode6.SelectedImageIndex = 9
        TreeNode6.Text = "Планы резервирования"
        TreeNode7.ImageIndex = 8
        TreeNode7.Name = "Analysis"
        TreeNode7.SelectedImageIndex = 8
        TreeNode7.Text = "Анализ загрузки"
        TreeNode8.ImageIndex = 1
        TreeNode8.Name = "Server"
        TreeNode8.SelectedImageIndex = 1
        TreeNode8.Text = "Сервер SQL"
        TreeNode9.ImageIndex = 18
        TreeNode9.Name = "Services"
        TreeNode9.SelectedImageIndex = 18
        TreeNode9.Text = "Службы"
        Me.trvMenu.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode8, TreeNode9})
        Me.trvMenu.SelectedImageIndex = 3
        Me.trvMenu.Size = New System.Drawing.Size(234, 481)
        Me.trvMenu.TabIndex = 0
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(61, 4)
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "database_connect.gif")
        Me.ImageList2.Images.SetKeyName(1, "server_run.gif")
        Me.ImageList2.Images.SetKeyName(2, "server_stop.gif")
        Me.ImageList2.Images.SetKeyName(3, "databases.gif")
        Me.ImageList2.Images.SetKeyName(4, "database.gif")
        Me.ImageList2.Images.SetKeyName(5, "users.gif")
        Me.ImageList2.Images.SetKeyName(6, "database_disconnect.gif")
        Me.ImageList2.Images.SetKeyName(7, "database_back.gif")
        Me.ImageList2.Images.SetKeyName(8, "users.gif")
        Me.ImageList2.Images.SetKeyName(9, "table_edit.gif")
        Me.ImageList2.Images.SetKeyName(10, "market_ico_on2.gif")
        Me.ImageList2.Images.SetKeyName(11, "user.gif")
        Me.ImageList2.Images.SetKeyName(12, "database.gif")
        Me.ImageList2.Images.SetKeyName(13, "application_xp_terminal.gif")
        Me.ImageList2.Images.SetKeyName(14, "database_save.gif")
        Me.ImageList2.Images.SetKeyName(15, "logo.ico")
        Me.ImageList2.Images.SetKeyName(16, "wms.png")
        Me.ImageList2.Images.SetKeyName(17, "wm_small4.png")
        Me.ImageList2.Images.SetKeyName(18, "services.png")
        Me.ImageList2.Images.SetKeyName(19, "arrow_refresh.png")
        Me.ImageList2.Images.SetKeyName(20, "wm_small4_off.png")
        Me.ImageList2.Images.SetKeyName(21, "exchangeSchema_small.png")
        Me.ImageList2.Images.SetKeyName(22, "exchangeSchema_small_off.png")
        '
        'HelpProvider1
        '
        Me.HelpProvider1.HelpNamespace = "C:\MMHelp\MMHelp.chm"
        '
        '_notifyIcon
        '
        Me._notifyIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me._notifyIcon.BalloonTipText = "Служба сохранения остановлена"
        Me._notifyIcon.BalloonTipTitle = "Служба сохранения Маркета остановлена"
        Me._notifyIcon.ContextMenuStrip = Me._notifyContextMenu
        Me._notifyIcon.Icon = CType(resources.GetObject("_notifyIcon.Icon"), System.Drawing.Icon)
        Me._notifyIcon.Text = "NotifyIcon1"
        Me._notifyIcon.Visible = True
        '
        '_notifyContextMenu
        '
        Me._notifyContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ManagerMenuItem, Me.StartMenuItem, Me.StopMenuItem, Me.ToolStripSeparator1, Me.ExitMenuItem})
        Me._notifyContextMenu.Name = "ContextMenuStrip1"
        Me._notifyContextMenu.Size = New System.Drawing.Size(273, 98)
        '
        'ManagerMenuItem
        '
        Me.ManagerMenuItem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ManagerMenuItem.Name = "ManagerMenuItem"
        Me.ManagerMenuItem.Size = New System.Drawing.Size(272, 22)
        Me.ManagerMenuItem.Text = "Маркет Менеджер"
        '
        'StartMenuItem
        '
        Me.StartMenuItem.Enabled = False
        Me.StartMenuItem.Image = My.Resources.Resources.control_play
        Me.StartMenuItem.Name = "StartMenuItem"
        Me.StartMenuItem.Size = New System.Drawing.Size(272, 22)
        Me.StartMenuItem.Text = "Старт службы резервирования"
        '
        'StopMenuItem
        '
        Me.StopMenuItem.Image = CType(resources.GetObject("StopMenuItem.Image"), System.Drawing.Image)
        Me.StopMenuItem.Name = "StopMenuItem"
        Me.StopMenuItem.Size = New System.Drawing.Size(272, 22)
        Me.StopMenuItem.Text = "Остановка службы резервирования"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(269, 6)
        '
        'ExitMenuItem
        '
        Me.ExitMenuItem.Image = My.Resources.Resources.cross1
        Me.ExitMenuItem.Name = "ExitMenuItem"
        Me.ExitMenuItem.Size = New System.Drawing.Size(272, 22)
        Me.ExitMenuItem.Text = "Выход"
        '
        '_iconsState
        '
        Me._iconsState.ImageStream = CType(resources.GetObject("_iconsState.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me._iconsState.TransparentColor = System.Drawing.Color.Transparent
        Me._iconsState.Images.SetKeyName(0, "market_ico_on2.ico")
        Me._iconsState.Images.SetKeyName(1, "market_ico_off2.ico")
        '
        'UpdateStateTimer
        '
        Me.UpdateStateTimer.Enabled = True
        Me.UpdateStateTimer.Interval = 2000
        '
        'UpdateBallonTimer
        '
        Me.UpdateBallonTimer.Enabled = True
        Me.UpdateBallonTimer.Interval = 600000
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SplitContainer1.Panel1.Controls.Add(Me.Panel1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.trvMenu)
        Me.SplitContainer1.Size = New System.Drawing.Size(234, 542)
        Me.SplitContainer1.SplitterDistance = 60
        Me.SplitContainer1.SplitterWidth = 1
        Me.SplitContainer1.TabIndex = 2
        Me.SplitContainer1.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackgroundImage = My.Resources.Resources.logo
        Me.Panel1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel1.Location = New System.Drawing.Point(6, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(228, 60)
        Me.Panel1.TabIndex = 0
        '
        'menu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(234, 542)
        Me.Controls.Add(Me.SplitContainer1)
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.HelpProvider1.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.TopicId)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(240, 570)
        Me.Name = "menu"
        Me.HelpProvider1.SetShowHelp(Me, False)
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Маркет Менеджер"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me._notifyContextMenu.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents trvMenu As System.Windows.Forms.TreeView
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Private WithEvents _notifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents _notifyContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ManagerMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StartMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StopMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _iconsState As System.Windows.Forms.ImageList
    Friend WithEvents UpdateStateTimer As System.Windows.Forms.Timer
    Friend WithEvents UpdateBallonTimer As System.Windows.Forms.Timer
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel

End Class
