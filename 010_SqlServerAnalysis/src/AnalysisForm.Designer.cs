namespace SqlServerAnalysis
{
	partial class AnalysisForm
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Label label1;
		private C1.Win.C1FlexGrid.C1FlexGrid analysisGrid;
		private System.Windows.Forms.Button startButton;
		private System.Windows.Forms.Button stopButton;
		private System.Windows.Forms.TextBox startTimeTextBox;
		private System.Windows.Forms.TextBox stopTimeTextBox;
		private System.Diagnostics.PerformanceCounter processorTimePerformanceCounter;
		private System.Timers.Timer tickTimer;
		private System.Timers.Timer fetchTimer;
		private System.Windows.Forms.ComboBox groupingCpuLoadComboBox;
		private ZedGraph.ZedGraphControl cpuUsageChart;
		private System.Windows.Forms.ContextMenuStrip chartContextMenu;
		private System.Windows.Forms.ToolStripMenuItem cancelZoomAndPanToolStripMenuItem;
		private System.Windows.Forms.ContextMenuStrip gridContextMenuStrip;
		private System.Windows.Forms.ToolStripMenuItem autoRefreshToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem saveDataToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem loadDataToolStripMenuItem;
		private System.Windows.Forms.OpenFileDialog openAzdFileDialog;
		private System.Windows.Forms.SaveFileDialog saveAzdFileDialog;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem refreshChartToolStripMenuItem;
		private System.Windows.Forms.CheckBox locksCheckBox;
		private System.Windows.Forms.ComboBox groupingLocksComboBox;
		private System.Windows.Forms.Button clearButton;

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AnalysisForm));
			this.panel1 = new System.Windows.Forms.Panel();
			this.label1 = new System.Windows.Forms.Label();
			this.analysisGrid = new C1.Win.C1FlexGrid.C1FlexGrid();
			this.gridContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.autoRefreshToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
			this.saveDataToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.loadDataToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.startButton = new System.Windows.Forms.Button();
			this.stopButton = new System.Windows.Forms.Button();
			this.startTimeTextBox = new System.Windows.Forms.TextBox();
			this.stopTimeTextBox = new System.Windows.Forms.TextBox();
			this.processorTimePerformanceCounter = new System.Diagnostics.PerformanceCounter();
			this.tickTimer = new System.Timers.Timer();
			this.fetchTimer = new System.Timers.Timer();
			this.groupingCpuLoadComboBox = new System.Windows.Forms.ComboBox();
			this.cpuUsageChart = new ZedGraph.ZedGraphControl();
			this.chartContextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.cancelZoomAndPanToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.refreshChartToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.openAzdFileDialog = new System.Windows.Forms.OpenFileDialog();
			this.saveAzdFileDialog = new System.Windows.Forms.SaveFileDialog();
			this.locksCheckBox = new System.Windows.Forms.CheckBox();
			this.groupingLocksComboBox = new System.Windows.Forms.ComboBox();
			this.clearButton = new System.Windows.Forms.Button();
			this.panel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.analysisGrid)).BeginInit();
			this.gridContextMenuStrip.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.processorTimePerformanceCounter)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.tickTimer)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.fetchTimer)).BeginInit();
			this.chartContextMenu.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
			// 
			this.panel1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.panel1.BackColor = System.Drawing.Color.White;
			this.panel1.Controls.Add(this.label1);
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(534, 60);
			this.panel1.TabIndex = 0;
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
			this.label1.Location = new System.Drawing.Point(12, 16);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(262, 24);
			this.label1.TabIndex = 1;
			this.label1.Text = "Анализ загрузки сервера";
			// 
			// analysisGrid
			// 
			this.analysisGrid.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
			this.analysisGrid.AllowEditing = false;
			this.analysisGrid.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
			this.analysisGrid.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.analysisGrid.AutoResize = false;
			this.analysisGrid.ColumnInfo = "0,0,0,0,0,85,Columns:";
			this.analysisGrid.ContextMenuStrip = this.gridContextMenuStrip;
			this.analysisGrid.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
			this.analysisGrid.ExtendLastCol = true;
			this.analysisGrid.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.Solid;
			this.analysisGrid.Location = new System.Drawing.Point(6, 93);
			this.analysisGrid.Name = "analysisGrid";
			this.analysisGrid.Rows.Count = 1;
			this.analysisGrid.Rows.DefaultSize = 17;
			this.analysisGrid.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
			this.analysisGrid.Size = new System.Drawing.Size(516, 317);
			this.analysisGrid.TabIndex = 1;
			this.analysisGrid.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.AnalysisGridOwnerDrawCell);
			// 
			// gridContextMenuStrip
			// 
			this.gridContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.autoRefreshToolStripMenuItem,
			this.toolStripMenuItem1,
			this.saveDataToolStripMenuItem,
			this.loadDataToolStripMenuItem});
			this.gridContextMenuStrip.Name = "gridContextMenuStrip";
			this.gridContextMenuStrip.Size = new System.Drawing.Size(171, 76);
			// 
			// autoRefreshToolStripMenuItem
			// 
			this.autoRefreshToolStripMenuItem.Checked = true;
			this.autoRefreshToolStripMenuItem.CheckOnClick = true;
			this.autoRefreshToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.autoRefreshToolStripMenuItem.Enabled = false;
			this.autoRefreshToolStripMenuItem.Name = "autoRefreshToolStripMenuItem";
			this.autoRefreshToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
			this.autoRefreshToolStripMenuItem.Text = "Авто обновление";
			// 
			// toolStripMenuItem1
			// 
			this.toolStripMenuItem1.Name = "toolStripMenuItem1";
			this.toolStripMenuItem1.Size = new System.Drawing.Size(167, 6);
			// 
			// saveDataToolStripMenuItem
			// 
			this.saveDataToolStripMenuItem.Name = "saveDataToolStripMenuItem";
			this.saveDataToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
			this.saveDataToolStripMenuItem.Text = "Сохранить...";
			this.saveDataToolStripMenuItem.Click += new System.EventHandler(this.SaveDataToolStripMenuItemClick);
			// 
			// loadDataToolStripMenuItem
			// 
			this.loadDataToolStripMenuItem.Name = "loadDataToolStripMenuItem";
			this.loadDataToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
			this.loadDataToolStripMenuItem.Text = "Загрузить...";
			this.loadDataToolStripMenuItem.Click += new System.EventHandler(this.LoadDataToolStripMenuItemClick);
			// 
			// startButton
			// 
			this.startButton.BackColor = System.Drawing.SystemColors.Control;
			this.startButton.BackgroundImage = global::SqlServerAnalysis.Properties.Resources.PlayHS;
			this.startButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
			this.startButton.Location = new System.Drawing.Point(6, 65);
			this.startButton.Name = "startButton";
			this.startButton.Size = new System.Drawing.Size(26, 23);
			this.startButton.TabIndex = 2;
			this.startButton.UseVisualStyleBackColor = true;
			this.startButton.Click += new System.EventHandler(this.StartButtonClick);
			// 
			// stopButton
			// 
			this.stopButton.BackColor = System.Drawing.SystemColors.Control;
			this.stopButton.BackgroundImage = global::SqlServerAnalysis.Properties.Resources.StopHS;
			this.stopButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
			this.stopButton.Enabled = false;
			this.stopButton.Location = new System.Drawing.Point(32, 65);
			this.stopButton.Name = "stopButton";
			this.stopButton.Size = new System.Drawing.Size(26, 23);
			this.stopButton.TabIndex = 3;
			this.stopButton.UseVisualStyleBackColor = true;
			this.stopButton.Click += new System.EventHandler(this.StopButtonClick);
			// 
			// startTimeTextBox
			// 
			this.startTimeTextBox.Location = new System.Drawing.Point(242, 66);
			this.startTimeTextBox.Name = "startTimeTextBox";
			this.startTimeTextBox.ReadOnly = true;
			this.startTimeTextBox.Size = new System.Drawing.Size(95, 20);
			this.startTimeTextBox.TabIndex = 4;
			// 
			// stopTimeTextBox
			// 
			this.stopTimeTextBox.Location = new System.Drawing.Point(341, 66);
			this.stopTimeTextBox.Name = "stopTimeTextBox";
			this.stopTimeTextBox.ReadOnly = true;
			this.stopTimeTextBox.Size = new System.Drawing.Size(95, 20);
			this.stopTimeTextBox.TabIndex = 4;
			// 
			// processorTimePerformanceCounter
			// 
			this.processorTimePerformanceCounter.CategoryName = "Processor";
			this.processorTimePerformanceCounter.CounterName = "% Processor Time";
			this.processorTimePerformanceCounter.InstanceName = "_Total";
			// 
			// tickTimer
			// 
			this.tickTimer.Interval = 500D;
			this.tickTimer.SynchronizingObject = this;
			this.tickTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.TickTimerElapsed);
			// 
			// fetchTimer
			// 
			this.fetchTimer.Interval = 5000D;
			this.fetchTimer.SynchronizingObject = this;
			this.fetchTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.FetchTimerElapsed);
			// 
			// groupingCpuLoadComboBox
			// 
			this.groupingCpuLoadComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.groupingCpuLoadComboBox.FormattingEnabled = true;
			this.groupingCpuLoadComboBox.Items.AddRange(new object[] {
			"По операции",
			"По операции подробно",
			"По пользователю",
			"По пользователю и операции",
			"По операции и пользователю"});
			this.groupingCpuLoadComboBox.Location = new System.Drawing.Point(86, 66);
			this.groupingCpuLoadComboBox.Name = "groupingCpuLoadComboBox";
			this.groupingCpuLoadComboBox.Size = new System.Drawing.Size(150, 21);
			this.groupingCpuLoadComboBox.TabIndex = 6;
			this.groupingCpuLoadComboBox.SelectionChangeCommitted += new System.EventHandler(this.GroupingComboBoxSelectionChangeCommitted);
			// 
			// cpuUsageChart
			// 
			this.cpuUsageChart.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.cpuUsageChart.ContextMenuStrip = this.chartContextMenu;
			this.cpuUsageChart.IsAutoScrollRange = true;
			this.cpuUsageChart.IsEnableVZoom = false;
			this.cpuUsageChart.IsShowPointValues = true;
			this.cpuUsageChart.Location = new System.Drawing.Point(6, 416);
			this.cpuUsageChart.Name = "cpuUsageChart";
			this.cpuUsageChart.ScrollGrace = 0D;
			this.cpuUsageChart.ScrollMaxX = 0D;
			this.cpuUsageChart.ScrollMaxY = 0D;
			this.cpuUsageChart.ScrollMaxY2 = 0D;
			this.cpuUsageChart.ScrollMinX = 0D;
			this.cpuUsageChart.ScrollMinY = 0D;
			this.cpuUsageChart.ScrollMinY2 = 0D;
			this.cpuUsageChart.Size = new System.Drawing.Size(516, 108);
			this.cpuUsageChart.TabIndex = 7;
			this.cpuUsageChart.ZoomEvent += new ZedGraph.ZedGraphControl.ZoomEventHandler(this.CpuUsageChartZoomEvent);
			this.cpuUsageChart.MouseDownEvent += new ZedGraph.ZedGraphControl.ZedMouseEventHandler(this.CpuUsageChartMouseDownEvent);
			this.cpuUsageChart.MouseUpEvent += new ZedGraph.ZedGraphControl.ZedMouseEventHandler(this.CpuUsageChartMouseUpEvent);
			this.cpuUsageChart.MouseMoveEvent += new ZedGraph.ZedGraphControl.ZedMouseEventHandler(this.CpuUsageChartMouseMoveEvent);
			// 
			// chartContextMenu
			// 
			this.chartContextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.cancelZoomAndPanToolStripMenuItem,
			this.refreshChartToolStripMenuItem});
			this.chartContextMenu.Name = "chartContextMenu";
			this.chartContextMenu.Size = new System.Drawing.Size(334, 48);
			// 
			// cancelZoomAndPanToolStripMenuItem
			// 
			this.cancelZoomAndPanToolStripMenuItem.Name = "cancelZoomAndPanToolStripMenuItem";
			this.cancelZoomAndPanToolStripMenuItem.Size = new System.Drawing.Size(333, 22);
			this.cancelZoomAndPanToolStripMenuItem.Text = "Отменить маштабирирование и перемещения";
			this.cancelZoomAndPanToolStripMenuItem.Click += new System.EventHandler(this.CancelZoomAndPanToolStripMenuItemClick);
			// 
			// refreshChartToolStripMenuItem
			// 
			this.refreshChartToolStripMenuItem.Name = "refreshChartToolStripMenuItem";
			this.refreshChartToolStripMenuItem.Size = new System.Drawing.Size(333, 22);
			this.refreshChartToolStripMenuItem.Text = "Обновить";
			this.refreshChartToolStripMenuItem.Click += new System.EventHandler(this.RefreshChartToolStripMenuItemClick);
			// 
			// openAzdFileDialog
			// 
			this.openAzdFileDialog.DefaultExt = "azd";
			this.openAzdFileDialog.Filter = "Данные анализа загрузки сервера|*.azd";
			this.openAzdFileDialog.RestoreDirectory = true;
			this.openAzdFileDialog.SupportMultiDottedExtensions = true;
			// 
			// saveAzdFileDialog
			// 
			this.saveAzdFileDialog.DefaultExt = "azd";
			this.saveAzdFileDialog.Filter = "Данные анализа загрузки сервера|*.azd";
			this.saveAzdFileDialog.RestoreDirectory = true;
			this.saveAzdFileDialog.SupportMultiDottedExtensions = true;
			// 
			// locksCheckBox
			// 
			this.locksCheckBox.AutoSize = true;
			this.locksCheckBox.Location = new System.Drawing.Point(442, 68);
			this.locksCheckBox.Name = "locksCheckBox";
			this.locksCheckBox.Size = new System.Drawing.Size(87, 17);
			this.locksCheckBox.TabIndex = 8;
			this.locksCheckBox.Text = "Блокировки";
			this.locksCheckBox.UseVisualStyleBackColor = true;
			this.locksCheckBox.CheckedChanged += new System.EventHandler(this.LocksCheckBoxCheckedChanged);
			// 
			// groupingLocksComboBox
			// 
			this.groupingLocksComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.groupingLocksComboBox.FormattingEnabled = true;
			this.groupingLocksComboBox.Items.AddRange(new object[] {
			"По времени",
			"По операции",
			"По пользователю",
			"По пользователю и операции",
			"По операции и пользователю"});
			this.groupingLocksComboBox.Location = new System.Drawing.Point(86, 66);
			this.groupingLocksComboBox.Name = "groupingLocksComboBox";
			this.groupingLocksComboBox.Size = new System.Drawing.Size(150, 21);
			this.groupingLocksComboBox.TabIndex = 9;
			this.groupingLocksComboBox.SelectionChangeCommitted += new System.EventHandler(this.GroupingComboBoxSelectionChangeCommitted);
			// 
			// clearButton
			// 
			this.clearButton.BackColor = System.Drawing.SystemColors.Control;
			this.clearButton.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("clearButton.BackgroundImage")));
			this.clearButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
			this.clearButton.Enabled = false;
			this.clearButton.Location = new System.Drawing.Point(58, 65);
			this.clearButton.Name = "clearButton";
			this.clearButton.Size = new System.Drawing.Size(26, 23);
			this.clearButton.TabIndex = 3;
			this.clearButton.UseVisualStyleBackColor = true;
			this.clearButton.Click += new System.EventHandler(this.ClearButtonClick);
			// 
			// AnalysisForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(230)))), ((int)(((byte)(220)))));
			this.ClientSize = new System.Drawing.Size(534, 536);
			this.Controls.Add(this.groupingLocksComboBox);
			this.Controls.Add(this.locksCheckBox);
			this.Controls.Add(this.cpuUsageChart);
			this.Controls.Add(this.analysisGrid);
			this.Controls.Add(this.groupingCpuLoadComboBox);
			this.Controls.Add(this.startButton);
			this.Controls.Add(this.panel1);
			this.Controls.Add(this.clearButton);
			this.Controls.Add(this.stopButton);
			this.Controls.Add(this.startTimeTextBox);
			this.Controls.Add(this.stopTimeTextBox);
			this.MinimizeBox = false;
			this.MinimumSize = new System.Drawing.Size(550, 574);
			this.Name = "AnalysisForm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "Анализ загрузки сервера";
			this.Load += new System.EventHandler(this.AnalysisForm_Load);
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.analysisGrid)).EndInit();
			this.gridContextMenuStrip.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.processorTimePerformanceCounter)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.tickTimer)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.fetchTimer)).EndInit();
			this.chartContextMenu.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
