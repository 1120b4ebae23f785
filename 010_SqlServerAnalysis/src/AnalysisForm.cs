/*
 * Measures CPU load and locking on the SQL Server on this machine, plots local CPU usage live, and
 * shows ratings from stored procedures in a grid. Start enables a 500 ms tick timer. Each tick
 * samples the processor counter into the chart and signals two background threads, and each thread
 * calls its server-side start procedure. A 5 s fetch timer refreshes the grid while auto refresh
 * is checked. Stop calls the finishing procedures, fetches the final result and switches the chart
 * from its rolling window to the full point list. After that, a drag on the chart narrows the grid
 * to a time range. Save writes the server protocol rows and chart points to a compressed file, and
 * Load reinserts them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using GaldaTix.Utils;
using GaldaTix.Utils.Data;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Forms;
using ZedGraph;
using Timer = System.Timers.Timer;

namespace SqlServerAnalysis
{
	public partial class AnalysisForm : Form
	{
		/// <summary>
		/// Selects which stored procedure fills the grid and which grouping combo box is active.
		/// </summary>
		private enum MeasureMode
		{
			Load,
			Locks
		}

		private const string MagicFileHeader = "Market Manager Analysis Data";
		/// <summary>
		/// Written into every saved file; LoadHeader accepts only this value.
		/// </summary>
		private const int FileVersion = 1;
		private static readonly TimeSpan OneSecond = TimeSpan.FromSeconds(1);
		/// <summary>
		/// Stays at index 0 of both wait arrays. WaitAny returns the lowest signalled index, so
		/// when this event and a start event are both set, the thread exits instead of starting
		/// another measurement.
		/// </summary>
		private readonly ManualResetEvent _stopThreadEvent = new ManualResetEvent(false);
		private readonly ManualResetEvent _startCpuLoadMeasureEvent = new ManualResetEvent(false);
		private readonly ManualResetEvent _startLocksMeasureEvent = new ManualResetEvent(false);
		private readonly WaitHandle[] _cpuLoadWaitableEvents;
		private readonly WaitHandle[] _locksWaitableEvents;
		/// <summary>
		/// One percentage per grid data row. The largest CPU time maps to 100; OwnerDrawCell scales
		/// the bar width from these values.
		/// </summary>
		private readonly List<double> _summCpuTimePercentList = new List<double>();
		private readonly SolidBrush _barBrush = new SolidBrush(Color.FromArgb(220, 230, 220));
		/// <summary>
		/// Holds every sample of the measurement. The chart switches to it after Stop or Load, and
		/// saving and selection bounds read from it.
		/// </summary>
		private readonly PointPairList _measureData = new PointPairList();
		/// <summary>
		/// Keeps only the latest 600 samples. At the 500 ms tick that is a live window of 300
		/// seconds.
		/// </summary>
		private readonly RollingPointPairList _rollingPoints = new RollingPointPairList(600);
		/// <summary>
		/// Column widths keyed by column name, plus the cursor row under the "RowPosition" key,
		/// kept so grid rebinding does not lose the user's layout.
		/// </summary>
		private readonly Dictionary<string, int> _columnSizes = new Dictionary<string, int>();
		private readonly SqlConnectionStringBuilder _connectionStringBuilder;
		private bool _measureCpuLoadError;
		private string _measureCpuLoadErrorMessage;
		private bool _measureLocksError;
		private string _measureLocksErrorMessage;
		private bool _haveMeasure;
		private bool _inTickTimer;
		private bool _inFetchTimer;
		/// <summary>
		/// Set while a fetch rebinds the grid. It blocks nested fetches, and OwnerDrawCell skips
		/// bar painting while it is set.
		/// </summary>
		private bool _inFetchResult;
		/// <summary>
		/// Width of the visible X range in XDate units (days). The default 60 s window is 60/86400
		/// ≈ 0.000694.
		/// </summary>
		private double _axisXInterval;
		private string _groupingValueForCpuLoad;
		private string _groupingValueForLocks;
		private bool _isNowStoppingMeasure;
		private bool _haveSelectionPoints;
		private Point _startSelectionPoint;
		private DateTime _selectionStartTime;
		private DateTime _selectionEndTime;
		/// <summary>
		/// Set when a mouse selection is rejected, so the zoom that ZedGraph applies next is undone
		/// in CpuUsageChartZoomEvent.
		/// </summary>
		private bool _isNeedUndoSelection;
		private MeasureMode _measureMode;

		public AnalysisForm()
		{
			InitializeComponent();
			InitCpuUsageChart();
			// Targets the server on the local machine with Windows authentication and no pooling.
			// ConnectTimeout is two days in seconds: 172800.
			_connectionStringBuilder = new SqlConnectionStringBuilder
			{
				ApplicationName = "Market Manager Analysis",
				DataSource = Environment.MachineName,
				InitialCatalog = "market",
				IntegratedSecurity = true,
				Pooling = false,
				ConnectTimeout = (int)TimeSpan.FromDays(2).TotalSeconds
			};
			_cpuLoadWaitableEvents = new WaitHandle[] { _stopThreadEvent, _startCpuLoadMeasureEvent };
			_locksWaitableEvents = new WaitHandle[] { _stopThreadEvent, _startLocksMeasureEvent };
			// Both workers are background threads, so they do not keep the process alive. They
			// start here, before Load runs, and wait idle until the tick timer signals them.
			var cpuLoadMeasureThread = new Thread(CpuLoadThreadBody)
			{
				IsBackground = true,
				Name = "AnalysisForm.CpuLoad"
			};
			var lockMeasureThread = new Thread(LocksThreadBody)
			{
				IsBackground = true,
				Name = "AnalysisForm.Locks"
			};
			cpuLoadMeasureThread.Start();
			lockMeasureThread.Start();
		}

		private void AnalysisForm_Load(object sender, EventArgs e)
		{
			// A failed connection or a wrong procedure count closes the form. Dispose then sets
			// the stop event for the already running threads.
			if (!CheckForSupport())
			{
				Close();
				return;
			}
			groupingCpuLoadComboBox.SelectedIndex = 0;
			_groupingValueForCpuLoad = (string)groupingCpuLoadComboBox.SelectedItem;
			groupingLocksComboBox.SelectedIndex = 0;
			_groupingValueForLocks = (string)groupingLocksComboBox.SelectedItem;
			// Mode starts as Load, so only the CPU grouping box is shown.
			groupingLocksComboBox.Visible = false;
		}

		/// <summary>
		/// Runs on the UI thread because the timer's SynchronizingObject is the form. The flag
		/// drops ticks that re-enter while one is still being handled.
		/// </summary>
		private void TickTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
			if (_inTickTimer) return;
			_inTickTimer = true;
			// While Stop is in progress, no new start signals are sent to the worker threads.
			if (!_isNowStoppingMeasure)
			{
				_startCpuLoadMeasureEvent.Set();
				_startLocksMeasureEvent.Set();
			}

			var stopTime = new XDate(DateTime.Now);
			// The first NextValue on a rate counter such as % Processor Time returns 0, because a
			// rate needs two samples.
			var cpuUsages = processorTimePerformanceCounter.NextValue();
			SafeSetTextBoxValue(stopTimeTextBox, Formater.ToString(stopTime, DateTimeFormat.English, "."));
			try
			{
				AddNewPoint(stopTime, cpuUsages);
			}
			catch (Exception)
			{
				// ignored
			}
			finally
			{
				_inTickTimer = false;
			}
		}

		private void FetchTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
			if (_inFetchTimer) return;
			_inFetchTimer = true;
			// Passes silent = true so a failing fetch does not pop an error box every 5 seconds.
			SafeFetchMeasureResult(true);
			_inFetchTimer = false;
		}

		private void StartButtonClick(object sender, EventArgs e)
		{
			// A running tick timer means a measurement is already active.
			if (tickTimer.Enabled) return;
			using (new WaitCursor(this))
			{
				_rollingPoints.Clear();
				_measureData.Clear();
				SetupChartPointList(false);
				SetupXAxisScale();
				ResetAnalysisGrid();
				_haveMeasure = false;
				_haveSelectionPoints = false;
				startTimeTextBox.Text = string.Empty;
				stopTimeTextBox.Text = string.Empty;
				ResetMeasureError();
				EnableDisableControls(true);
				// Blocks the UI thread for one tick interval, then checks MeasureError. Only the
				// worker threads write those error flags, when a start procedure returns a nonzero
				// code.
				Thread.Sleep((int)tickTimer.Interval);
				if (MeasureError)
				{
					EnableDisableControls(false);
				}
			}
			if (MeasureError)
			{
				var message = new StringBuilder();
				message.AppendLine("Ошибка запуска измерения:");
				if (_measureCpuLoadError) message.AppendLine(_measureCpuLoadErrorMessage);
				if (_measureLocksError) message.AppendLine(_measureLocksErrorMessage);
				this.ErrorBox(message.ToString());
			}
		}

		private void SetupChartPointList(bool useMeasureData)
		{
			var curveItem = cpuUsageChart.GraphPane.CurveList[0];
			// The rolling list is shown while measuring; the full list is shown after Stop or
			// Load.
			curveItem.Points = !useMeasureData ? (IPointList)_rollingPoints : _measureData;
		}

		private void StopButtonClick(object sender, EventArgs e)
		{
			if (!tickTimer.Enabled) return;
			_isNowStoppingMeasure = true;
			EnableDisableControls(false);
			// Both finishing procedures run with silent = false, so each failure shows its own
			// error box. The final fetch still follows.
			StopMeasureCpuLoad(false);
			StopMeasureLocks(false);
			FetchMeasureResult(false);
			// Reads the first and last samples, so this relies on at least one tick having added a
			// point.
			var min = new XDate(_measureData[0].X);
			var max = new XDate(_measureData[_measureData.Count - 1].X);
			SetupChartPointList(true);
			SetupXAxisScale(min, max);
			RefreshCpuUsageChart();
			_isNowStoppingMeasure = false;
			_haveMeasure = true;
		}

		private void ClearButtonClick(object sender, EventArgs e)
		{
			// Short-circuit order: if clearing the measure table fails, the lock table is not
			// cleared. One failure shows the ErrorBox and then this warning.
			if (!ClearMeasureTable() || !ClearLockTable())
			{
				MessageBox.Show(@"Ошибка очистки таблиц протоколов", "Очистка", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		/// <summary>
		/// Shared by both grouping combo boxes; _measureMode decides which stored grouping value is
		/// updated.
		/// </summary>
		private void GroupingComboBoxSelectionChangeCommitted(object sender, EventArgs e)
		{
			// While a timer-driven fetch runs with auto refresh on, the commit is dropped. The box
			// then shows the new item, but the stored grouping keeps the old one.
			if (_inFetchTimer && autoRefreshToolStripMenuItem.Checked) return;

			switch (_measureMode)
			{
				case MeasureMode.Load:
					_groupingValueForCpuLoad = (string)groupingCpuLoadComboBox.SelectedItem;
					break;
				case MeasureMode.Locks:
					_groupingValueForLocks = (string)groupingLocksComboBox.SelectedItem;
					break;
			}

			// During a measurement, auto refresh applies the new grouping on the next fetch tick.
			// Without auto refresh, the grid is fetched at once.
			if (tickTimer.Enabled)
			{
				if (!autoRefreshToolStripMenuItem.Checked)
				{
					FetchMeasureResult(false);
				}
				return;
			}
			if (_haveMeasure)
			{
				FetchMeasureResult(false);
			}
		}

		private void CpuUsageChartZoomEvent(ZedGraphControl sender, ZoomState oldState, ZoomState newState)
		{
			if (!_isNeedUndoSelection) return;
			_isNeedUndoSelection = false;
			// Pops the zoom state that ZedGraph has just pushed for a rejected drag, so an invalid
			// selection leaves the view unchanged.
			cpuUsageChart.ZoomOut(cpuUsageChart.GraphPane);
		}

		private void AnalysisGridOwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			// Bars are drawn only in Load mode with the "По операции" grouping, only in that one
			// column, and only for data rows outside any fetch.
			if (_measureMode == MeasureMode.Locks || analysisGrid.DataSource == null || _groupingValueForCpuLoad != "По операции" ||
				analysisGrid.Cols[e.Col].Name != "Суммарное процессорное время" || e.Row < analysisGrid.Rows.Fixed ||
				_inFetchResult)
			{
				return;
			}
			try
			{
				var rowIndex = e.Row - analysisGrid.Rows.Fixed;
				var bounds = e.Bounds;
				var maxCellWidth = analysisGrid.Cols[e.Col].WidthDisplay;
				if (rowIndex >= 0 && rowIndex < _summCpuTimePercentList.Count)
				{
					// Example: a 200-pixel column and 50 % give a 100-pixel bar. A 0 % row still
					// gets the 2-pixel minimum.
					bounds.Width = (int)(maxCellWidth * _summCpuTimePercentList[rowIndex] / 100);
					if (bounds.Width < 2) bounds.Width = 2;
					// draw background and border
					e.DrawCell(DrawCellFlags.Background | DrawCellFlags.Border);
					// draw the bar
					bounds.Inflate(-1, -1);
					e.Graphics.FillRectangle(_barBrush, bounds);
					// draw the text over the bar
					e.DrawCell(DrawCellFlags.Content);
				}
			}
			catch (Exception)
			{
				// Stops in the debugger when one is attached and swallows the error. Otherwise it
				// rethrows.
				if (Debugger.IsAttached)
				{
					Debugger.Break();
					return;
				}
				throw;
			}
		}

		private void CancelZoomAndPanToolStripMenuItemClick(object sender, EventArgs e)
		{
			cpuUsageChart.ZoomOutAll(cpuUsageChart.GraphPane);
			_haveSelectionPoints = false;
			// With the selection cleared, the grid is fetched again for the whole measured range.
			FetchMeasureResult(false);
		}

		private void RefreshChartToolStripMenuItemClick(object sender, EventArgs e)
		{
			cpuUsageChart.Refresh();
		}

		private void SaveDataToolStripMenuItemClick(object sender, EventArgs e)
		{
			if (!_haveMeasure || _measureData.Count == 0) return;
			// The default file name carries the first sample's time as yyyyMMddHHmmss.
			saveAzdFileDialog.FileName = string.Format("ДанныеАнализа_{0}.azd", new XDate(_measureData[0].X).DateTime.ToString("yyyyMMddHHmmss"));
			if (saveAzdFileDialog.ShowDialog(this) != DialogResult.OK) return;
			SaveData(saveAzdFileDialog.FileName);
		}

		private void LoadDataToolStripMenuItemClick(object sender, EventArgs e)
		{
			if (_haveMeasure && this.AskBoxYesNo("Имеющиеся данные будут потерены. Загрузить другие данные?") == DialogResult.No)
			{
				return;
			}
			if (openAzdFileDialog.ShowDialog(this) != DialogResult.OK) return;
			// Both server protocol tables and the local points are cleared before reading. If
			// LoadData fails part way, rows already inserted stay on the server and _haveMeasure
			// stays false.
			ClearMeasureTable();
			ClearLockTable();
			_measureData.Clear();
			_haveMeasure = false;
			if (!LoadData(openAzdFileDialog.FileName)) return;
			_haveMeasure = true;
			FetchMeasureResult(false);
			var min = new XDate(_measureData[0].X);
			var max = new XDate(_measureData[_measureData.Count - 1].X);
			SetupChartPointList(true);
			SetupXAxisScale(min, max);
			RefreshCpuUsageChart();
		}

		private bool CpuUsageChartMouseDownEvent(ZedGraphControl sender, MouseEventArgs e)
		{
			_haveSelectionPoints = false;
			// Returning true tells ZedGraph the event is handled, which blocks its default zoom
			// and pan while selection is not allowed.
			if (!IsCanSelect) return true;
			// A drag starts a selection only with the control's zoom button and zoom modifier
			// keys, and only when the press lands inside a chart rectangle.
			if (e.Button != cpuUsageChart.ZoomButtons || ModifierKeys != cpuUsageChart.ZoomModifierKeys)
			{
				return false;
			}
			if (cpuUsageChart.MasterPane.FindChartRect(e.Location) == null) return true;
			_haveSelectionPoints = true;
			_startSelectionPoint = e.Location;
			return false;
		}

		private bool CpuUsageChartMouseMoveEvent(ZedGraphControl sender, MouseEventArgs e)
		{
			if (!IsCanSelect) return true;

			return false;
		}

		private bool CpuUsageChartMouseUpEvent(ZedGraphControl sender, MouseEventArgs e)
		{
			if (!IsCanSelect) return true;

			if (!_haveSelectionPoints) return false;
			var pane = cpuUsageChart.GraphPane;
			// Clamps the release point to the pane, so a release outside the control still maps to
			// a time at the edge.
			var boundedMouse = BoundPointToRect(e.Location, pane.Rect);
			double t1, t2, x2;
			double[] yVals, y2Vals;
			pane.ReverseTransform(_startSelectionPoint, out t1, out x2, out yVals, out y2Vals);
			pane.ReverseTransform(boundedMouse, out t2, out x2, out yVals, out y2Vals);
			_selectionStartTime = new XDate(Math.Min(t1, t2));
			_selectionEndTime = new XDate(Math.Max(t1, t2));
			if (_selectionStartTime > _selectionEndTime)
			{
				var xchg = _selectionStartTime;
				_selectionStartTime = _selectionEndTime;
				_selectionEndTime = xchg;
			}
			var chartStartTime = new XDate(_measureData[0].X).DateTime;
			var chartStopTime = new XDate(_measureData[_measureData.Count - 1].X).DateTime;
			// A selection is kept only if it lasts at least one second and lies within the first
			// and last sample. Example: a drag from 10:00:05.0 to 10:00:05.6 lasts 0.6 s, so it is
			// rejected and its zoom is undone.
			if ((_selectionEndTime - _selectionStartTime).Duration() >= OneSecond && 
				_selectionStartTime >= chartStartTime && _selectionEndTime <= chartStopTime &&
				_selectionStartTime < _selectionEndTime)
			{
				_haveSelectionPoints = true;
				FetchMeasureResult(false);
				return false;
			}
			_haveSelectionPoints = false;
			// Returning false lets ZedGraph finish its zoom, which raises the zoom event where
			// this flag undoes it.
			_isNeedUndoSelection = true;
			return false;
		}

		private void LocksCheckBoxCheckedChanged(object sender, EventArgs e)
		{
			_measureMode = locksCheckBox.Checked ? MeasureMode.Locks : MeasureMode.Load;
			groupingCpuLoadComboBox.Visible = !locksCheckBox.Checked;
			groupingLocksComboBox.Visible = locksCheckBox.Checked;
			// Refetches the current range silently for the newly chosen mode.
			FetchMeasureResult(true);
		}

		private bool IsCanSelect
		{
			get
			{
				// Selection is possible only after a measurement was stopped or loaded and has
				// points.
				return !tickTimer.Enabled && _haveMeasure && _measureData.Count != 0;
			}
		}

		private bool MeasureError 
		{ 
			get
			{
				return _measureCpuLoadError || _measureLocksError;
			} 
		}

		private void ResetMeasureError()
		{
			_measureCpuLoadError = false;
			_measureLocksError = false;
			_measureCpuLoadErrorMessage = string.Empty;
			_measureLocksErrorMessage = string.Empty;
		}

		/// <summary>
		/// Example: for a rectangle spanning X 10..110, a mouse X of 150 becomes 110; Y is clamped
		/// the same way.
		/// </summary>
		private static PointF BoundPointToRect(Point mousePt, RectangleF rect)
		{
			var p = new PointF(mousePt.X, mousePt.Y);
			if (mousePt.X < rect.X)
				p.X = rect.X;
			if (mousePt.X > rect.Right)
				p.X = rect.Right;
			if (mousePt.Y < rect.Y)
				p.Y = rect.Y;
			if (mousePt.Y > rect.Bottom)
				p.Y = rect.Bottom;
			return p;
		}

		private delegate void SetTextBoxValueDelegate(TextBox textBox, string text);

		/// <summary>
		/// Marshals the text assignment to the control's thread when it is called from a worker
		/// thread, as StartMeasureCpuLoad does.
		/// </summary>
		private void SafeSetTextBoxValue(TextBox textBox, string text)
		{
			if (textBox.InvokeRequired)
			{
				// It's on a different thread, so use Invoke.
				textBox.Invoke(new SetTextBoxValueDelegate(SafeSetTextBoxValue), textBox, text);
			}
			else
			{
				// It's on the same thread, no need for Invoke
				textBox.Text = text;
			}
		}

		private void InitCpuUsageChart()
		{
			cpuUsageChart.IsEnableVEdit = false;
			cpuUsageChart.IsEnableVPan = false;
			cpuUsageChart.IsEnableVZoom = false;
			var pane = cpuUsageChart.GraphPane;
			pane.Title.IsVisible = false;
			pane.Chart.Fill = new Fill(Color.Black);
			// The curve starts on the rolling list; SetupChartPointList later swaps its Points
			// source.
			pane.AddCurve("Загрузка процессора", _rollingPoints, Color.Green, SymbolType.None);
			pane.CurveList[0].Label.IsVisible = false;
			InitAxis(pane.XAxis);
			pane.XAxis.Type = AxisType.Date;
			pane.XAxis.Scale.MajorUnit = DateUnit.Second;
			pane.XAxis.Scale.MinorUnit = DateUnit.Second;
			// The date axis steps in one-second units. Scale labels are hidden by InitAxis, so
			// only the grid lines show.
			pane.XAxis.Scale.MajorStep = 1;
			pane.XAxis.Scale.MinorStep = 1;
			SetupXAxisScale();
			InitAxis(pane.YAxis);
			pane.YAxis.Type = AxisType.Linear;
			// The range is padded below 0 and above 100, so samples at those limits stay inside
			// the plot.
			pane.YAxis.Scale.Min = -.5;
			pane.YAxis.Scale.Max = 101;
			pane.YAxis.Scale.MajorStep = 10;
			pane.YAxis.Scale.MinorStep = 10;
		}

		private static void InitAxis(Axis axis)
		{
			axis.Title.IsVisible = false;
			axis.Scale.IsVisible = false;
			axis.MajorGrid.IsVisible = true;
			axis.MajorGrid.IsZeroLine = false;
			axis.MajorGrid.Color = Color.DarkGreen;
			axis.MajorGrid.PenWidth = 1;
			axis.MajorGrid.DashOff = 0;
			axis.MajorGrid.DashOn = 1;
			axis.MinorGrid.IsVisible = false;
		}

		private void SetupXAxisScale(XDate min, XDate max)
		{
			// Ranges shorter than one tick (500 ms) are ignored and the previous scale stays. This
			// happens, for example, when a single sample gives min equal to max.
			if ((max.DateTime - min.DateTime).Duration() < TimeSpan.FromMilliseconds(tickTimer.Interval)) return;
			_axisXInterval = max - min;
			var pane = cpuUsageChart.GraphPane;
			var xAxisScale = pane.XAxis.Scale;
			xAxisScale.Min = min;
			xAxisScale.Max = max;
		}

		/// <summary>
		/// Shows a 60-second window starting now.
		/// </summary>
		private void SetupXAxisScale()
		{
			var now = DateTime.Now;
			var min = new XDate(now);
			var max = new XDate(now.AddSeconds(60));
			SetupXAxisScale(min, max);
		}

		private void AddNewPoint(XDate time, float cpuUsage)
		{
			// Each sample goes to both lists: the rolling one for the live view and the full one
			// for later analysis.
			_rollingPoints.Add(time, cpuUsage);
			_measureData.Add(new PointPair(time, cpuUsage));
			SafeUpdateChartScale(time);
		}

		private delegate void UpdateChartScaleDelegate(XDate time);

		private void SafeUpdateChartScale(XDate time)
		{
			if (cpuUsageChart.InvokeRequired)
			{
				// It's on a different thread, so use Invoke.
				cpuUsageChart.Invoke(new UpdateChartScaleDelegate(SafeUpdateChartScale), time);
			}
			else
			{
				// It's on the same thread, no need for Invoke
				var pane = cpuUsageChart.GraphPane;
				var scaleX = pane.XAxis.Scale;
				// When a sample passes the right edge, the window jumps forward. The old Max then
				// sits a quarter of the width from the left. Example: with a 60 s window ending at
				// 12:01:00, the new window is 12:00:45 to 12:01:45.
				if (time > scaleX.Max)
				{
					scaleX.Min = scaleX.Max - _axisXInterval / 4;
					scaleX.Max = scaleX.Min + _axisXInterval;
				}
				RefreshCpuUsageChart();
			}
		}

		private void RefreshCpuUsageChart()
		{
			cpuUsageChart.AxisChange();
			cpuUsageChart.Invalidate();
		}

		private delegate void FetchMeasureResultDelegate(bool silent);
		/// <summary>
		/// Runs the fetch on the UI thread and does nothing unless auto refresh is checked.
		/// </summary>
		private void SafeFetchMeasureResult(bool silent)
		{
			if (InvokeRequired)
			{
				Invoke(new FetchMeasureResultDelegate(SafeFetchMeasureResult), silent);
			}
			else
			{
				if (autoRefreshToolStripMenuItem.Checked)
				{
					FetchMeasureResult(silent);
				}
			}
		}

		private void FetchMeasureResult(bool silent)
		{
			// Once a start procedure has reported an error, no results are fetched until Start
			// resets the flags.
			if (MeasureError) return;
			// A valid chart selection takes precedence over the full measured range. With no
			// samples, nothing is fetched.
			if (_haveSelectionPoints)
			{
				FetchMeasureResult(_selectionStartTime, _selectionEndTime, silent);
				return;
			}
			if (_measureData.Count != 0)
			{
				var startTime = new XDate(_measureData[0].X).DateTime;
				var stopTime = new XDate(_measureData[_measureData.Count - 1].X).DateTime;
				FetchMeasureResult(startTime, stopTime, silent);
			}
		}

		private void FetchMeasureResult(DateTime startTime, DateTime stopTime, bool silent)
		{
			switch (_measureMode)
			{
				case MeasureMode.Load:
					FetchCpuLoadResult(startTime, stopTime, silent);
					break;
				case MeasureMode.Locks:
					FetchLocksResult(startTime, stopTime, silent);
					break;
			}
		}

		private void FetchCpuLoadResult(DateTime startTime, DateTime stopTime, bool silent)
		{
			// Returning here skips the request entirely, so a second call during a fetch is lost
			// rather than queued.
			if (_inFetchResult) return;
			_inFetchResult = true;
			startTimeTextBox.Text = Formater.ToString(startTime, DateTimeFormat.English, ".");
			stopTimeTextBox.Text = Formater.ToString(stopTime, DateTimeFormat.English, ".");
			var table = new DataTable();
			try
			{
				using (var connection = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					connection.Open();
					using (var cmd = connection.CreateCommand())
					{
						cmd.CommandText = "RS_Рейтинг_загрузки_ЦП";
						cmd.CommandType = CommandType.StoredProcedure;
						cmd.Parameters.AddWithValue("@Период_начало", startTime);
						cmd.Parameters.AddWithValue("@Период_конец", stopTime);
						cmd.Parameters.AddWithValue("@Группировка", _groupingValueForCpuLoad);
						cmd.Parameters.AddWithValue("@Сортировка", "По ЦП");
						using (var da = new SqlDataAdapter(cmd)) da.Fill(table);
					}
				}
			}
			catch (Exception ex)
			{
				if (!silent)
				this.ErrorBox("Ошибка получения результатов для анализа.", ex);
				_inFetchResult = false;
				return;
			}
			// Bar percentages are computed only for the first combo item, the same grouping that
			// OwnerDrawCell checks by name. Example: sums of 200 and 50 give 100 and 25.
			if (groupingCpuLoadComboBox.SelectedIndex == 0)
			{
				_summCpuTimePercentList.Clear();
				var maxSumCpuTime = 0;
				foreach (DataRow row in table.Rows)
				{
					var summCpuTime = (int)row["Суммарное процессорное время"];
					if (summCpuTime > maxSumCpuTime)
					{
						maxSumCpuTime = summCpuTime;
					}
					_summCpuTimePercentList.Add(summCpuTime);
				}
				var coefficient = (100.0 / maxSumCpuTime);
				for (var i = 0; i < _summCpuTimePercentList.Count; i++)
				{
					_summCpuTimePercentList[i] *= coefficient;
				}
			}
			// Widths saved before rebinding are restored after the per-grouping defaults. Any
			// column already seen with a positive width therefore keeps the user's width, not the
			// default.
			SaveColumnSizesAndPosition(analysisGrid);
			analysisGrid.Redraw = false;
			analysisGrid.DataSource = table;
			switch (_groupingValueForCpuLoad)
			{
				case "По операции подробно":
					analysisGrid.Cols["Операция"].Width = 185;
					analysisGrid.Cols["Текст"].Width = 185;
					break;
				case "По пользователю":
					break;
				default:
					analysisGrid.Cols["Операция"].Width = _groupingValueForCpuLoad == "По пользователю и операции" || _groupingValueForCpuLoad == "По операции и пользователю" ? 300 : 370;
					break;
			}
			RestoreColumnSizesAndPosition(analysisGrid);
			analysisGrid.Redraw = true;
			_inFetchResult = false;
		}

		private void FetchLocksResult(DateTime startTime, DateTime stopTime, bool silent)
		{
			if (_inFetchResult) return;
			_inFetchResult = true;
			startTimeTextBox.Text = Formater.ToString(startTime, DateTimeFormat.English, ".");
			stopTimeTextBox.Text = Formater.ToString(stopTime, DateTimeFormat.English, ".");
			var table = new DataTable();
			try
			{
				using (var connection = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					connection.Open();
					using (var cmd = connection.CreateCommand())
					{
						cmd.CommandText = "RS_Рейтинг_блокировок";
						cmd.CommandType = CommandType.StoredProcedure;
						cmd.Parameters.AddWithValue("@Период_начало", startTime);
						cmd.Parameters.AddWithValue("@Период_конец", stopTime);
						cmd.Parameters.AddWithValue("@Группировка", _groupingValueForLocks);
						using (var da = new SqlDataAdapter(cmd)) da.Fill(table);
					}
				}
			}
			catch (Exception ex)
			{
				if (!silent)
					this.ErrorBox("Ошибка получения результатов для анализа.", ex);
				_inFetchResult = false;
				return;
			}
			// Unlike the CPU load fetch, this path neither saves nor restores column widths.
			var grouping = _groupingValueForLocks;
			analysisGrid.Redraw = false;
			analysisGrid.DataSource = table;
			switch (grouping)
			{
				case "По пользователю":
					break;
				default:
					analysisGrid.Cols["Операция"].Width = 185;
					break;
			}
			analysisGrid.Redraw = true;
			_inFetchResult = false;
		}

		private void CpuLoadThreadBody()
		{
			while (true)
			{
				var i = WaitHandle.WaitAny(_cpuLoadWaitableEvents);
				if (i == 0)
				{
					break;
				}
				// The start event is reset before and after the call. The start procedure has no
				// command timeout, so a tick that arrives during a long call is cleared, and the
				// next start happens only after the call returns.
				_startCpuLoadMeasureEvent.Reset();
				try
				{
					StartMeasureCpuLoad();
				}
				catch (Exception)
				{
					// ignored
				}
				finally
				{
					_startCpuLoadMeasureEvent.Reset();
				}
			}
		}

		private void LocksThreadBody()
		{
			while (true)
			{
				var i = WaitHandle.WaitAny(_locksWaitableEvents);
				if (i == 0)
				{
					break;
				}
				_startLocksMeasureEvent.Reset();
				try
				{
					StartMeasureLocks();
				}
				catch (Exception)
				{
					// ignored
				}
				finally
				{
					_startLocksMeasureEvent.Reset();
				}
			}
		}

		private bool ClearMeasureTable()
		{
			var result = true;
			try
			{
				using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					cn.Open();
					// Deletes every row of the table.
					cn.ExecuteNonQuery("delete from [Протокол загрузки сервера]");
				}
			}
			catch (Exception ex)
			{
				this.ErrorBox("Ошибка очистки таблицы для анализа загрузки", ex);
				result = false;
			}
			return result;
		}

		private bool ClearLockTable()
		{
			var result = true;
			try
			{
				using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					cn.Open();
					cn.ExecuteNonQuery("delete from [Протокол блокировок]");
				}
			}
			catch (Exception ex)
			{
				this.ErrorBox("Ошибка очистки таблицы для блокировок", ex);
				result = false;
			}
			return result;
		}
		
		private void StartMeasureLocks()
		{
			using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
			{
				cn.Open();
				using (var cmd = cn.CreateCommand())
				{
					cmd.CommandText = "Протоколирование_блокировок_запуск";
					cmd.CommandType = CommandType.StoredProcedure;
					cmd.CommandTimeout = 0;
					// The procedure reports its result through a return code and a message of up
					// to 300 characters. A nonzero code sets the flag that Start and
					// FetchMeasureResult check.
					var msgParam = cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300);
					msgParam.Direction = ParameterDirection.Output;
					var returnParam = cmd.Parameters.Add("Return", SqlDbType.Int);
					returnParam.Direction = ParameterDirection.ReturnValue;
					cmd.ExecuteNonQuery();
					if ((int) returnParam.Value != 0)
					{
						_measureLocksError = true;
						_measureLocksErrorMessage = (string) msgParam.Value;
					}
				}
				cn.Close();
			}
		}

		private void StartMeasureCpuLoad()
		{
			// Runs on the worker thread. It resets the chart to a fresh 60-second window and
			// records the start time in its text box.
			SetupXAxisScale();
			SafeSetTextBoxValue(startTimeTextBox, Formater.ToString(DateTime.Now, DateTimeFormat.English, "."));
			using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
			{
				cn.Open();
				using (var cmd = cn.CreateCommand())
				{
					cmd.CommandText = "Протоколирование_загрузки_ЦП_запуск";
					cmd.CommandType = CommandType.StoredProcedure;
					cmd.CommandTimeout = 0;
					// Passes 30 for both threshold parameters.
					cmd.Parameters.AddWithValue("@Критерии_ЦП_ms", 30);
					cmd.Parameters.AddWithValue("@Критерии_Время_выполнения_ms", 30);
					var msgParam = cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300);
					msgParam.Direction = ParameterDirection.Output;
					var returnParam = cmd.Parameters.Add("Return", SqlDbType.Int);
					returnParam.Direction = ParameterDirection.ReturnValue;
					cmd.ExecuteNonQuery();
					if ((int) returnParam.Value != 0)
					{
						_measureCpuLoadError = true;
						_measureCpuLoadErrorMessage = (string)msgParam.Value;
					}
				}
				cn.Close();
			}
		}

		/// <summary>
		/// silent = true suppresses the error box; Dispose uses it while the form is closing.
		/// </summary>
		private void StopMeasureCpuLoad(bool silent)
		{
			try
			{
				using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					cn.Open();
					var msgParam = new SqlParameter("@Сообщение", SqlDbType.VarChar, 300) { Direction = ParameterDirection.Output };
					var returnParam = new SqlParameter("Return", SqlDbType.Int) { Direction = ParameterDirection.ReturnValue };
					cn.ExecuteNonQuery(CommandType.StoredProcedure, "Протоколирование_загрузки_ЦП_завершение", new List<SqlParameter>
					{
						msgParam, returnParam
					});
					cn.Close();
				}
			}
			catch (Exception ex)
			{
				if (!silent)
				this.ErrorBox("Ошибка остановки измерения.", ex);
			}
		}

		private void StopMeasureLocks(bool silent)
		{
			try
			{
				using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					cn.Open();
					var msgParam = new SqlParameter("@Сообщение", SqlDbType.VarChar, 300) { Direction = ParameterDirection.Output };
					var returnParam = new SqlParameter("Return", SqlDbType.Int) { Direction = ParameterDirection.ReturnValue };
					cn.ExecuteNonQuery(CommandType.StoredProcedure, "Протоколирование_блокировок_завершение", new List<SqlParameter>
					{
						msgParam, returnParam
					});
					cn.Close();
				}
			}
			catch (Exception ex)
			{
				if (!silent)
				this.ErrorBox("Ошибка остановки измерения.", ex);
			}
		}

		protected override void Dispose(bool disposing)
		{
			// Signals both worker threads to leave their loops. If a measurement is still running,
			// the timers stop and both finishing procedures run without messages.
			_stopThreadEvent.Set();
			if (tickTimer.Enabled)
			{
				tickTimer.Enabled = fetchTimer.Enabled = false;
				StopMeasureCpuLoad(true);
				StopMeasureLocks(true);
			}
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void EnableDisableControls(bool isMeasure)
		{
			// One flag switches the controls between two groups. Setting tickTimer and fetchTimer
			// Enabled here is what starts and stops the sampling.
			saveDataToolStripMenuItem.Enabled = 
			loadDataToolStripMenuItem.Enabled = 
			startButton.Enabled = 
			clearButton.Enabled = !isMeasure;
			stopButton.Enabled =
			tickTimer.Enabled =
			fetchTimer.Enabled =
			autoRefreshToolStripMenuItem.Enabled = isMeasure;
		}

		private void ResetAnalysisGrid()
		{
			analysisGrid.DataSource = null;
			analysisGrid.Redraw = false;
			// Removes every data row below the fixed header rows while painting is suspended.
			while (analysisGrid.Rows.Count > analysisGrid.Rows.Fixed)
			{
				analysisGrid.Rows.Remove(analysisGrid.Rows.Fixed);
			}
			analysisGrid.Redraw = true;
		}

		private bool CheckForSupport()
		{
			int sp;
			try
			{
				using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					cn.Open();
					sp = (int)cn.ExecuteScalar(Properties.Resources.SelectSpCount);
					cn.Close();
				}
			}
			catch (Exception ex)
			{
				this.ErrorBox("Ошибка проверки поддержки \"Анализ SQL сервера\"", ex);
				return false;
			}
			// The count returned by the SelectSpCount resource must be exactly 6; any other value
			// closes the form.
			if (sp != 6)
			{
				this.ErrorBox("Анализ SQL сервера не поддерживается. Требуется обновление Маркета");
				return false;
			}
			return true;
		}

		private void SaveColumnSizesAndPosition(C1FlexGridBase flexGrid)
		{
			try
			{
				foreach (Column column in flexGrid.Cols)
				{
					_columnSizes[column.Name] = column.Width;
				}
				// Stored in the same dictionary as the widths, under the "RowPosition" key.
				_columnSizes["RowPosition"] = flexGrid.CursorCell.BottomRow;
			}
			catch (Exception)
			{
			}
		}

		private void RestoreColumnSizesAndPosition(C1FlexGridBase flexGrid)
		{
			try
			{
				foreach (Column column in flexGrid.Cols)
				{
					if (_columnSizes.ContainsKey(column.Name))
					{
						var width = _columnSizes[column.Name];
						if (width > 0)
						{
							column.Width = width;
						}
					}
				}
				if (_columnSizes.ContainsKey("RowPosition"))
				{
					// Reselects the saved row in column 0. Errors such as an out-of-range row are
					// swallowed.
					flexGrid.Select(_columnSizes["RowPosition"], 0);
				}
			}
			catch (Exception)
			{
			}
		}

		private ILightDataTable LoadTable()
		{
			ILightDataTable tableData = null;
			try
			{
				using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
				{
					cn.Open();
					using (var reader = cn.ExecuteReader(Properties.Resources.SelectProtocolRows))
					{
						tableData = LightDataTable.FromReader(reader);
						reader.Close();
					}
				}
			}
			catch (Exception ex)
			{
				this.ErrorBox("Не могу получить данные", ex);
			}
			// Returns null after showing an error; SaveData then writes nothing.
			return tableData;
		}

		/// <summary>
		/// These converters map null and DBNull to DateTime.MinValue, an empty string or 0, so
		/// every row writes fixed-type values.
		/// </summary>
		private static DateTime SafeToDateTime(object value)
		{
			return value != null && !Convert.IsDBNull(value) ? (DateTime)value : DateTime.MinValue;
		}

		private static string SafeToString(object value)
		{
			return value != null && !Convert.IsDBNull(value) ? (string)value : string.Empty;
		}

		private static int SafeToInt(object value)
		{
			return value != null && !Convert.IsDBNull(value) ? (int)value : 0;
		}

		/// <summary>
		/// Reverses SafeToDateTime on load: MinValue goes back to DBNull. An empty string likewise
		/// becomes NULL, while an int read from the file stays 0.
		/// </summary>
		private static object ToObject(DateTime value)
		{
			return value == DateTime.MinValue ? DBNull.Value : (object)value;
		}

		private static object ToObject(string value)
		{
			return string.IsNullOrEmpty(value) ? DBNull.Value : (object)value;
		}

		private void SaveData(string filePath)
		{
			var tableData = LoadTable();
			if (tableData == null) return;
			try
			{
				// File layout inside a Deflate stream: header, row count and rows, then point
				// count and (X, Y) doubles. LoadData must read these parts in the same order.
				using (var stream = new DeflateStream(File.Open(filePath, FileMode.Create, FileAccess.Write, FileShare.Read), CompressionMode.Compress))
				{
					using (var writer = new BinaryWriter(stream))
					{
						SaveHeader(writer, tableData.Columns.Count);
						SaveTableRows(writer, tableData);
						SaveChartPoints(writer);
						writer.Close();
					}
					stream.Close();
				}
			}
			catch (Exception ex)
			{
				this.ErrorBox("Ошибка сохранения", ex);
			}
		}

		private static void SaveHeader(BinaryWriter writer, int columns)
		{
			writer.Write(MagicFileHeader);
			writer.Write(FileVersion);
			writer.Write(columns);
		}

		private void SaveChartPoints(BinaryWriter writer)
		{
			writer.Write(_measureData.Count);
			for (var i = 0; i < _measureData.Count; i++)
			{
				writer.Write(_measureData[i].X);
				writer.Write(_measureData[i].Y);
			}
		}

		private static void SaveTableRows(BinaryWriter writer, ILightDataTable tableData)
		{
			writer.Write(tableData.Rows.Count);
			for (var i = 0; i < tableData.Rows.Count; i++)
			{
				// Each row holds ten fields in a fixed order; LoadTableRows reads them back in
				// exactly this order. DateTime.ToBinary keeps the Kind of the value.
				writer.Write(SafeToDateTime(tableData.Rows[i]["Время"]).ToBinary());
				writer.Write(SafeToString(tableData.Rows[i]["Пользователь"]));
				writer.Write(SafeToString(tableData.Rows[i]["Компьютер"]));
				writer.Write(SafeToDateTime(tableData.Rows[i]["Начало выполнения"]).ToBinary());
				writer.Write(SafeToDateTime(tableData.Rows[i]["Конец выполнения"]).ToBinary());
				writer.Write(SafeToInt(tableData.Rows[i]["ЦП"]));
				writer.Write(SafeToInt(tableData.Rows[i]["Время выполнения, ms"]));
				writer.Write(SafeToString(tableData.Rows[i]["Операция"]));
				writer.Write(SafeToString(tableData.Rows[i]["Текст"]));
				writer.Write(SafeToString(tableData.Rows[i]["Приложение"]));
			}
		}

		private bool LoadData(string filePath)
		{
			try
			{
				using (var stream = new DeflateStream(File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.Read), CompressionMode.Decompress))
				{
					using (var reader = new BinaryReader(stream))
					{
						LoadHeader(reader);
						LoadTableRows(reader);
						LoadChartPoints(reader);
						reader.Close();
					}
					stream.Close();
				}
			}
			catch (Exception ex)
			{
				this.ErrorBox("Ошибка загрузки", ex);
				return false;
			}
			return true;
		}

		private void LoadChartPoints(BinaryReader reader)
		{
			var countPoints = reader.ReadInt32();
			for (var i = 0; i < countPoints; i++)
			{
				// X is read before Y, matching SaveChartPoints.
				_measureData.Add(reader.ReadDouble(), reader.ReadDouble());
			}
		}

		private void LoadTableRows(BinaryReader reader)
		{
			var countRows = reader.ReadInt32();
			using (var cn = new SqlConnection(_connectionStringBuilder.ConnectionString))
			{
				cn.Open();
				// Rows are inserted one at a time as they are read, over one open connection.
				for (var i = 0; i < countRows; i++)
				{
					var time = ToObject(DateTime.FromBinary(reader.ReadInt64()));
					var user = ToObject(reader.ReadString());
					var comp = ToObject(reader.ReadString());
					var startTime = ToObject(DateTime.FromBinary(reader.ReadInt64()));
					var endTime = ToObject(DateTime.FromBinary(reader.ReadInt64()));
					var cpu = reader.ReadInt32();
					var timeExecuteMs = reader.ReadInt32();
					var operation = ToObject(reader.ReadString());
					var text = ToObject(reader.ReadString());
					var app = ToObject(reader.ReadString());
					cn.ExecuteNonQuery(CommandType.Text, Properties.Resources.InsertProtocolRow, new List<SqlParameter>
					{
						new SqlParameter("@time", time),
						new SqlParameter("@user", user),
						new SqlParameter("@comp", comp),
						new SqlParameter("@startTime", startTime),
						new SqlParameter("@endTime", endTime),
						new SqlParameter("@cpu", cpu),
						new SqlParameter("@timeExecuteMs", timeExecuteMs),
						new SqlParameter("@operation", operation),
						new SqlParameter("@text", text),
						new SqlParameter("@app", app)
					});
				}
				cn.Close();
			}
		}

		private static void LoadHeader(BinaryReader reader)
		{
			if (reader.ReadString().CompareTo(MagicFileHeader) != 0)
			{
				throw new AnalysisFormException("Неизвестный формат файла");
			}
			if (reader.ReadInt32() != FileVersion)
			{
				throw new AnalysisFormException("Неизвестная версия файла");
			}
			// The stored column count must be 11; any other value is rejected like an unknown
			// format, and LoadData shows the exception.
			if (reader.ReadInt32() != 11)
			{
				throw new AnalysisFormException("Не правильное число колонок");
			}
		}
	}
}
