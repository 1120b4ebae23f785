// Заменитель сетки ComponentOne C1FlexGrid (сборка C1.Win.C1FlexGrid; в NuGet её нет).
// Элемент WinForms на основе DataGridView только с теми членами, которые вызывают 002 (дерево и
// список диалога фильтра) и 010 (рейтинги загрузки). Нумерация строк и столбцов — как у вызывающих:
// фиксированные строки идут первыми (при Rows.Fixed = 1 строка 0 — заголовки столбцов), фиксированный
// столбец — заголовок строк. Данные (DataSource) копируются в строки сетки; узлы дерева, их уровни,
// свёрнутость, отметки строк (ListBox) и стили хранятся при строках и рисуются самой сеткой.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid.Util.BaseControls
{
	/// <summary>Рамка всей сетки (вызывающие задают её числом).</summary>
	public enum BorderStyleEnum { }
}

namespace C1.Win.C1FlexGrid
{
	public enum AllowDraggingEnum { None, Rows }
	public enum AllowSortingEnum { None }
	public enum FocusRectEnum { Solid, Inset }
	/// <summary>Row — курсор выделяет строку; ListBox — щелчок отмечает и снимает отметку строки.</summary>
	public enum SelectionModeEnum { Row, ListBox }
	public enum DrawModeEnum { Normal, OwnerDraw }
	public enum TreeStyleFlags { CompleteLeaf }
	public enum BorderStyleEnum { None }
	public enum TextAlignEnum { LeftCenter, CenterCenter }
	public enum TextEffectEnum { Inset }
	public enum EditFlags { None }
	[Flags] public enum ScrollFlags { }
	public enum NodeTypeEnum { LastChild }
	[Flags] public enum DrawCellFlags { Background = 1, Border = 2, Content = 4 }

	public class RangeEventArgs : EventArgs { }
	public delegate void RangeEventHandler(object sender, RangeEventArgs e);

	public class RowColEventArgs : EventArgs
	{
		public RowColEventArgs(int row, int col) { Row = row; Col = col; }
		public int Row { get; private set; }
		public int Col { get; private set; }
	}
	public delegate void RowColEventHandler(object sender, RowColEventArgs e);

	/// <summary>Ячейка, которую рисует обработчик OwnerDrawCell; DrawCell рисует её части по-обычному.</summary>
	public class OwnerDrawCellEventArgs : EventArgs
	{
		readonly C1FlexGridBase _grid;
		readonly DataGridViewCellPaintingEventArgs _e;
		internal bool Drawn;
		internal OwnerDrawCellEventArgs(C1FlexGridBase grid, DataGridViewCellPaintingEventArgs e, int row, int col) { _grid = grid; _e = e; Row = row; Col = col; }
		public int Row { get; private set; }
		public int Col { get; private set; }
		public Rectangle Bounds { get { return _e.CellBounds; } }
		public Graphics Graphics { get { return _e.Graphics; } }
		public void DrawCell(DrawCellFlags flags)
		{
			_grid.PaintCell(_e, flags);
			Drawn = true;
		}
	}
	public delegate void OwnerDrawCellEventHandler(object sender, OwnerDrawCellEventArgs e);

	public struct CellRange
	{
		internal CellRange(int row) : this() { BottomRow = row; }
		public int BottomRow { get; private set; }
	}

	public class CellBorder
	{
		readonly CellStyle _owner;
		internal BorderStyleEnum? style;
		Color _color;
		internal CellBorder(CellStyle owner) { _owner = owner; }
		public BorderStyleEnum Style { get { return style ?? BorderStyleEnum.None; } set { style = value; _owner.Changed(); } }
		public Color Color { get { return _color; } set { _color = value; _owner.Changed(); } }
	}

	/// <summary>Стиль ячеек; пустой цвет или невыставленное выравнивание берутся из стиля Normal.</summary>
	public class CellStyle
	{
		readonly C1FlexGridBase _grid;
		Color _back, _fore;
		internal TextAlignEnum? textAlign;
		TextEffectEnum _effect;
		internal CellStyle(C1FlexGridBase grid) { _grid = grid; Border = new CellBorder(this); }
		public Color BackColor { get { return _back; } set { _back = value; Changed(); } }
		public Color ForeColor { get { return _fore; } set { _fore = value; Changed(); } }
		public CellBorder Border { get; private set; }
		public TextAlignEnum TextAlign { get { return textAlign ?? TextAlignEnum.LeftCenter; } set { textAlign = value; Changed(); } }
		/// <summary>
		/// Stored but never read when painting, so text is always drawn flat, while C1FlexGrid
		/// draws it raised or inset as set.
		/// </summary>
		public TextEffectEnum TextEffect { get { return _effect; } set { _effect = value; Changed(); } }
		public void Clear()
		{
			_back = _fore = Color.Empty;
			textAlign = null;
			Border.style = null;
			Changed();
		}
		internal void CopyFrom(CellStyle s)
		{
			_back = s._back; _fore = s._fore; textAlign = s.textAlign; _effect = s._effect;
			Border.style = s.Border.style; Border.Color = s.Border.Color;
		}
		internal void Changed() { _grid.ApplyStyles(); }
	}

	public class CellStyleCollection
	{
		readonly C1FlexGridBase _grid;
		readonly Dictionary<string, CellStyle> _custom = new Dictionary<string, CellStyle>(StringComparer.OrdinalIgnoreCase);
		internal CellStyleCollection(C1FlexGridBase grid)
		{
			_grid = grid;
			Normal = new CellStyle(grid); Focus = new CellStyle(grid); Highlight = new CellStyle(grid);
			EmptyArea = new CellStyle(grid); Fixed = new CellStyle(grid);
		}
		public CellStyle Normal { get; private set; }
		public CellStyle Focus { get; private set; }
		public CellStyle Highlight { get; private set; }
		public CellStyle EmptyArea { get; private set; }
		public CellStyle Fixed { get; private set; }
		public CellStyle this[string name] { get { CellStyle s; return _custom.TryGetValue(name, out s) ? s : null; } }
		/// <summary>Новый именованный стиль — копия basedOn.</summary>
		public CellStyle Add(string name, CellStyle basedOn)
		{
			var s = new CellStyle(_grid);
			if (basedOn != null) s.CopyFrom(basedOn);
			_custom[name] = s;
			return s;
		}
	}

	public class GridTree
	{
		readonly C1FlexGridBase _grid;
		int _indent = 16, _column = -1;
		TreeStyleFlags _style;
		Color _lineColor = SystemColors.ControlDark;
		internal GridTree(C1FlexGridBase grid) { _grid = grid; }
		public int Indent { get { return _indent; } set { _indent = value; _grid.Invalidate(); } }
		/// <summary>Столбец, в котором рисуются отступы, кнопки и картинки узлов; -1 — дерева нет.</summary>
		public int Column { get { return _column; } set { _column = value; _grid.Invalidate(); } }
		public TreeStyleFlags Style { get { return _style; } set { _style = value; _grid.Invalidate(); } }
		public Color LineColor { get { return _lineColor; } set { _lineColor = value; _grid.Invalidate(); } }
	}

	public class Column
	{
		readonly C1FlexGridBase _grid;
		internal readonly DataGridViewColumn GridColumn;
		internal Column(C1FlexGridBase grid, DataGridViewColumn c) { _grid = grid; GridColumn = c; }
		public string Name { get { return GridColumn.Name; } set { GridColumn.Name = value; } }
		public int Width { get { return GridColumn.Width; } set { GridColumn.Width = value; } }
		/// <summary>Ширина на экране: 0 у скрытого столбца.</summary>
		public int WidthDisplay { get { return GridColumn.Visible ? GridColumn.Width : 0; } }
		public bool Visible
		{
			get { return GridColumn.Visible; }
			set { GridColumn.Visible = value; _grid.UpdateLastCol(); }
		}
	}

	public class ColumnCollection : IEnumerable
	{
		readonly C1FlexGridBase _grid;
		int _fixed;
		internal ColumnCollection(C1FlexGridBase grid) { _grid = grid; }
		DataGridViewColumnCollection Grid { get { return _grid.GridColumns; } }
		/// <summary>Фиксированный столбец показывается заголовком строк.</summary>
		public int Fixed
		{
			get { return _fixed; }
			set { _fixed = value; _grid.RowHeadersVisible = value > 0; }
		}
		public int Count
		{
			get { return _fixed + Grid.Count; }
			set
			{
				int n = Math.Max(0, value - _fixed);
				while (Grid.Count > n) Grid.RemoveAt(Grid.Count - 1);
				while (Grid.Count < n) Grid.Add(new DataGridViewTextBoxColumn { SortMode = DataGridViewColumnSortMode.NotSortable });
				_grid.UpdateLastCol();
			}
		}
		public Column this[int index] { get { return Wrap(Grid[index - _fixed]); } }
		public Column this[string name]
		{
			get
			{
				foreach (DataGridViewColumn c in Grid)
					if (string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)) return Wrap(c);
				return null;
			}
		}
		Column Wrap(DataGridViewColumn c)
		{
			var col = c.Tag as Column;
			if (col == null) c.Tag = col = new Column(_grid, c);
			return col;
		}
		public IEnumerator GetEnumerator()
		{
			var list = new List<Column>();
			foreach (DataGridViewColumn c in Grid) list.Add(Wrap(c));
			return list.GetEnumerator();
		}
	}

	public class Row
	{
		internal readonly C1FlexGridBase Grid;
		internal readonly DataGridViewRow GridRow;
		internal bool isNode, collapsed, selected;
		internal int level;
		internal Image image;
		CellStyle _style;
		Node _node;
		internal Row(C1FlexGridBase grid, DataGridViewRow r) { Grid = grid; GridRow = r; }
		public int Index { get { return GridRow.Index < 0 || GridRow.DataGridView != Grid ? -1 : GridRow.Index + Grid.Rows.Fixed; } }
		public bool IsNode { get { return isNode; } set { isNode = value; Grid.UpdateTree(); } }
		public Node Node { get { return _node ?? (_node = new Node(this)); } }
		/// <summary>Отметка строки (режим ListBox); о смене сообщает AfterSelChange.</summary>
		public bool Selected
		{
			get { return selected; }
			set
			{
				if (selected == value) return;
				selected = value;
				Grid.InvalidateRow(GridRow.Index);
				Grid.RaiseAfterSelChange();
			}
		}
		public CellStyle Style { get { return _style; } set { _style = value; Grid.InvalidateRow(GridRow.Index); } }
		public object this[int col] { get { return Grid[Index, col]; } set { Grid[Index, col] = value; } }
	}

	/// <summary>Узел дерева: потомки — идущие следом строки с уровнем больше, чем у узла.</summary>
	public class Node
	{
		readonly Row _row;
		internal Node(Row row) { _row = row; }
		public Row Row { get { return _row; } }
		public int Level { get { return _row.level; } set { _row.level = value; _row.Grid.UpdateTree(); } }
		public Image Image { get { return _row.image; } set { _row.image = value; _row.Grid.InvalidateRow(_row.GridRow.Index); } }
		/// <summary>Перед сменой состояния сетка поднимает BeforeCollapse, затем прячет или показывает потомков.</summary>
		public bool Collapsed
		{
			get { return _row.collapsed; }
			set
			{
				if (_row.collapsed == value) return;
				_row.Grid.RaiseBeforeCollapse(_row.Index);
				_row.collapsed = value;
				_row.Grid.UpdateTree();
			}
		}
		public Node AddNode(NodeTypeEnum type, string text)
		{
			var grid = _row.Grid;
			int at = grid.LastDescendant(_row.GridRow.Index) + 1;
			Row child = grid.InsertGridRow(at);
			if (grid.GridColumns.Count > 0) child.GridRow.Cells[Math.Max(0, grid.Tree.Column - grid.Cols.Fixed)].Value = text;
			child.isNode = true;
			child.level = _row.level + 1;
			grid.UpdateTree();
			return child.Node;
		}
		public void RemoveNode()
		{
			var grid = _row.Grid;
			int first = _row.GridRow.Index, last = grid.LastDescendant(first);
			for (int i = last; i >= first; i--) grid.GridRows.RemoveAt(i);
			grid.UpdateTree();
		}
	}

	public class RowCollection
	{
		readonly C1FlexGridBase _grid;
		int _fixed = 1;
		internal RowCollection(C1FlexGridBase grid) { _grid = grid; }
		DataGridViewRowCollection Grid { get { return _grid.GridRows; } }
		/// <summary>Фиксированная строка показывается заголовками столбцов.</summary>
		public int Fixed
		{
			get { return _fixed; }
			set { _fixed = value; _grid.ColumnHeadersVisible = value > 0; }
		}
		public int Count
		{
			get { return _fixed + Grid.Count; }
			set
			{
				int n = Math.Max(0, value - _fixed);
				while (Grid.Count > n) Grid.RemoveAt(Grid.Count - 1);
				while (Grid.Count < n) _grid.InsertGridRow(Grid.Count);
			}
		}
		public int DefaultSize
		{
			get { return _grid.RowTemplate.Height; }
			set
			{
				_grid.RowTemplate.Height = value;
				foreach (DataGridViewRow r in Grid) r.Height = value;
			}
		}
		public Row this[int index] { get { return _grid.RowOf(Grid[index - _fixed]); } }
		public void Remove(int index) { Grid.RemoveAt(index - _fixed); _grid.UpdateTree(); }
	}

	public class C1FlexGridBase : DataGridView
	{
		readonly RowCollection _rows;
		readonly ColumnCollection _cols;
		readonly CellStyleCollection _styles;
		readonly GridTree _tree;
		object _dataSource;
		bool _redraw = true, _syncing, _extendLastCol;
		DataGridViewRow _cursor;
		SelectionModeEnum _selectionMode;

		public C1FlexGridBase()
		{
			_rows = new RowCollection(this);
			_cols = new ColumnCollection(this);
			_styles = new CellStyleCollection(this);
			_tree = new GridTree(this);
			AllowUserToAddRows = false;
			AllowUserToDeleteRows = false;
			AllowUserToResizeRows = false;
			RowHeadersVisible = false;
			EnableHeadersVisualStyles = false;
			base.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			MultiSelect = false;
			ApplyStyles();
		}

		internal DataGridViewRowCollection GridRows { get { return base.Rows; } }
		internal DataGridViewColumnCollection GridColumns { get { return base.Columns; } }

		public event RangeEventHandler AfterRowColChange;
		public event RangeEventHandler AfterSelChange;
		public event RowColEventHandler BeforeCollapse;
		public event OwnerDrawCellEventHandler OwnerDrawCell;

		public new RowCollection Rows { get { return _rows; } }
		public ColumnCollection Cols { get { return _cols; } }
		public CellStyleCollection Styles { get { return _styles; } }
		public GridTree Tree { get { return _tree; } }

		public AllowDraggingEnum AllowDragging { get; set; }
		public AllowSortingEnum AllowSorting { get; set; }
		/// <summary>
		/// Only stored: nothing here reads it, while in C1FlexGrid it makes the grid size columns
		/// to their content when data is bound.
		/// </summary>
		public bool AutoResize { get; set; }
		/// <summary>
		/// Setting ColumnInfo or StyleInfo only keeps the string here; C1FlexGrid parses it and
		/// applies the column and style settings.
		/// </summary>
		public string ColumnInfo { get; set; }
		public string StyleInfo { get; set; }
		/// <summary>
		/// FocusRect, DrawMode aside, EditOptions, ScrollOptions, AllowDragging and BorderStyle are
		/// only stored and never read, so the grid keeps DataGridView behaviour; with
		/// AllowDragging.Rows, C1FlexGrid lets the user drag rows, which does not happen here.
		/// </summary>
		public FocusRectEnum FocusRect { get; set; }
		public DrawModeEnum DrawMode { get; set; }
		public EditFlags EditOptions { get; set; }
		public ScrollFlags ScrollOptions { get; set; }
		public new Util.BaseControls.BorderStyleEnum BorderStyle { get; set; }

		public bool AllowEditing { get { return !ReadOnly; } set { ReadOnly = !value; } }

		public new SelectionModeEnum SelectionMode
		{
			get { return _selectionMode; }
			set { _selectionMode = value; Invalidate(); }
		}

		/// <summary>Последний видимый столбец растягивается до правого края.</summary>
		public bool ExtendLastCol { get { return _extendLastCol; } set { _extendLastCol = value; UpdateLastCol(); } }

		/// <summary>Пока Redraw = false, сетка не перерисовывается; вызывающие по нему же отличают свои перемещения курсора.</summary>
		public bool Redraw
		{
			get { return _redraw; }
			set { _redraw = value; if (value) Invalidate(); }
		}

		/// <summary>Таблица (DataTable или DataView): её столбцы и строки копируются в сетку.</summary>
		public new object DataSource
		{
			get { return _dataSource; }
			set
			{
				// Rows and columns are copied once, so later changes to the table are not shown,
				// unlike the live binding of C1FlexGrid; any source other than a DataTable or
				// DataView throws here, while C1FlexGrid binds other lists as well.
				var view = value as DataView ?? (value is DataTable ? ((DataTable)value).DefaultView : null);
				if (value != null && view == null) throw new NotSupportedException("Источник данных сетки — DataTable или DataView.");
				_dataSource = value;
				_cursor = null;
				base.Rows.Clear();
				base.Columns.Clear();
				if (view == null) return;
				foreach (DataColumn dc in view.Table.Columns)
					base.Columns.Add(new DataGridViewTextBoxColumn { Name = dc.ColumnName, HeaderText = dc.Caption, ValueType = dc.DataType, SortMode = DataGridViewColumnSortMode.NotSortable });
				foreach (DataRowView rv in view) base.Rows.Add(rv.Row.ItemArray);
				UpdateLastCol();
			}
		}

		/// <summary>Значение ячейки; в фиксированной строке — заголовок столбца.</summary>
		public new object this[int row, int col]
		{
			get
			{
				if (col < _cols.Fixed) return null;
				if (row < _rows.Fixed) return base.Columns[col - _cols.Fixed].HeaderText;
				return base.Rows[row - _rows.Fixed].Cells[col - _cols.Fixed].Value;
			}
			set
			{
				if (col < _cols.Fixed) return;
				if (row < _rows.Fixed) base.Columns[col - _cols.Fixed].HeaderText = Convert.ToString(value);
				else base.Rows[row - _rows.Fixed].Cells[col - _cols.Fixed].Value = value;
			}
		}

		/// <summary>Строка курсора; -1 — курсора нет. Курсор может стоять и на скрытой (свёрнутой) строке.</summary>
		public new int Row
		{
			get { return _cursor != null && _cursor.DataGridView == this && _cursor.Index >= 0 ? _cursor.Index + _rows.Fixed : -1; }
			set { SetCursor(value >= _rows.Fixed && value < _rows.Count ? base.Rows[value - _rows.Fixed] : null, true); }
		}

		public CellRange CursorCell { get { return new CellRange(Row); } }

		/// <summary>
		/// The column is ignored and only the cursor row moves; C1FlexGrid also moves the cursor to
		/// that column.
		/// </summary>
		public void Select(int row, int col) { Row = row; }

		public Row AddItem(string item) { return AddItem(item, _rows.Count); }

		/// <summary>Вставляет строку на место index; текст — в первый столбец.</summary>
		public Row AddItem(string item, int index)
		{
			Row r = InsertGridRow(index - _rows.Fixed);
			if (base.Columns.Count > 0) r.GridRow.Cells[0].Value = item;
			UpdateTree();
			return r;
		}

		/// <summary>Ищет строку по тексту ячейки столбца col, начиная с rowStart; wrap — затем с первой строки данных.</summary>
		public int FindRow(string text, int rowStart, int col, bool caseSensitive, bool fullMatch, bool wrap)
		{
			var cmp = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
			return Find(rowStart, wrap, r =>
			{
				string s = Convert.ToString(this[r, col]);
				return fullMatch ? string.Equals(s, text, cmp) : s.StartsWith(text ?? string.Empty, cmp);
			});
		}

		/// <summary>Ищет строку, где ячейка столбца col равна значению.</summary>
		public int FindRow(object value, int rowStart, int col, bool wrap)
		{
			return Find(rowStart, wrap, r =>
			{
				object v = this[r, col];
				return Equals(v, value) || (v != null && value != null &&
					Convert.ToString(v, CultureInfo.InvariantCulture) == Convert.ToString(value, CultureInfo.InvariantCulture));
			});
		}

		int Find(int rowStart, bool wrap, Predicate<int> match)
		{
			int start = Math.Max(rowStart, _rows.Fixed);
			for (int r = start; r < _rows.Count; r++) if (match(r)) return r;
			if (wrap) for (int r = _rows.Fixed; r < start && r < _rows.Count; r++) if (match(r)) return r;
			return -1;
		}

		/// <summary>
		/// The column is ignored and a hidden row is not scrolled to; the row is made the first
		/// displayed one even when already in view, whereas C1FlexGrid only scrolls as far as
		/// needed to show the cell.
		/// </summary>
		public void ShowCell(int row, int col)
		{
			if (row < _rows.Fixed || row >= _rows.Count) return;
			var r = base.Rows[row - _rows.Fixed];
			if (r.Visible) FirstDisplayedScrollingRowIndex = r.Index;
		}

		public void AutoSizeCols()
		{
			foreach (DataGridViewColumn c in base.Columns)
				if (c.Visible && c.AutoSizeMode != DataGridViewAutoSizeColumnMode.Fill)
					c.Width = Math.Max(c.MinimumWidth, c.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, true));
		}

		internal Row RowOf(DataGridViewRow r)
		{
			var row = r.Tag as Row;
			if (row == null) r.Tag = row = new Row(this, r);
			return row;
		}

		internal Row InsertGridRow(int gridIndex)
		{
			var r = (DataGridViewRow)RowTemplate.Clone();
			r.CreateCells(this);
			base.Rows.Insert(gridIndex, r);
			return RowOf(base.Rows[gridIndex]);
		}

		static int LevelOf(DataGridViewRow r)
		{
			var row = r.Tag as Row;
			return row != null && row.isNode ? row.level : int.MaxValue;
		}

		/// <summary>Последняя строка поддерева узла в строке gridIndex (индекс DataGridView).</summary>
		internal int LastDescendant(int gridIndex)
		{
			int level = LevelOf(base.Rows[gridIndex]), i = gridIndex;
			while (i + 1 < base.Rows.Count && LevelOf(base.Rows[i + 1]) > level) i++;
			return i;
		}

		/// <summary>Прячет строки под свёрнутыми узлами и показывает остальные.</summary>
		internal void UpdateTree()
		{
			int collapsedLevel = -1;
			foreach (DataGridViewRow r in base.Rows)
			{
				int level = LevelOf(r);
				bool visible = !(collapsedLevel >= 0 && level > collapsedLevel);
				if (visible)
				{
					var row = r.Tag as Row;
					collapsedLevel = row != null && row.isNode && row.collapsed ? level : -1;
				}
				if (r.Visible == visible) continue;
				if (!visible && CurrentCell != null && CurrentCell.RowIndex == r.Index) SyncCurrentCell(null);
				r.Visible = visible;
			}
			Invalidate();
		}

		void SetCursor(DataGridViewRow r, bool syncGrid)
		{
			bool changed = r != _cursor;
			_cursor = r;
			if (syncGrid) SyncCurrentCell(r);
			if (!changed) return;
			Invalidate();
			if (AfterRowColChange != null) AfterRowColChange(this, new RangeEventArgs());
			if (_selectionMode == SelectionModeEnum.Row) RaiseAfterSelChange();
		}

		/// <summary>Ставит текущую ячейку DataGridView на строку курсора, если её видно.</summary>
		void SyncCurrentCell(DataGridViewRow r)
		{
			DataGridViewCell cell = null;
			if (r != null && r.Visible)
			{
				int col = CurrentCell != null && base.Columns[CurrentCell.ColumnIndex].Visible ? CurrentCell.ColumnIndex : -1;
				if (col < 0) foreach (DataGridViewColumn c in base.Columns) if (c.Visible) { col = c.Index; break; }
				if (col >= 0) cell = r.Cells[col];
			}
			if (CurrentCell == cell) return;
			_syncing = true;
			try { CurrentCell = cell; }
			finally { _syncing = false; }
		}

		internal void RaiseAfterSelChange()
		{
			if (AfterSelChange != null) AfterSelChange(this, new RangeEventArgs());
		}

		internal void RaiseBeforeCollapse(int row)
		{
			if (BeforeCollapse != null) BeforeCollapse(this, new RowColEventArgs(row, _tree.Column));
		}

		internal void UpdateLastCol()
		{
			DataGridViewColumn last = null;
			foreach (DataGridViewColumn c in base.Columns)
			{
				if (c.AutoSizeMode == DataGridViewAutoSizeColumnMode.Fill) c.AutoSizeMode = DataGridViewAutoSizeColumnMode.None;
				if (c.Visible) last = c;
			}
			if (_extendLastCol && last != null) last.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
		}

		/// <summary>Переносит общие стили (Normal, EmptyArea, Fixed) в настройки DataGridView.</summary>
		internal void ApplyStyles()
		{
			if (_styles == null) return;
			BackgroundColor = Or(_styles.EmptyArea.BackColor, SystemColors.AppWorkspace);
			CellBorderStyle = _styles.Normal.Border.style == BorderStyleEnum.None ? DataGridViewCellBorderStyle.None : DataGridViewCellBorderStyle.Single;
			var h = ColumnHeadersDefaultCellStyle;
			h.BackColor = Or(_styles.Fixed.BackColor, SystemColors.Control);
			h.ForeColor = Or(_styles.Fixed.ForeColor, SystemColors.ControlText);
			h.Alignment = Align(_styles.Fixed.textAlign ?? TextAlignEnum.LeftCenter);
			Invalidate();
		}

		static Color Or(Color c, Color fallback) { return c.IsEmpty ? fallback : c; }

		static DataGridViewContentAlignment Align(TextAlignEnum a)
		{
			return a == TextAlignEnum.CenterCenter ? DataGridViewContentAlignment.MiddleCenter : DataGridViewContentAlignment.MiddleLeft;
		}

		/// <summary>
		/// Цвета ячейки: стиль строки (или Normal); у строки курсора — Focus, у отмеченной — Highlight
		/// (пустые цвета Focus берутся из Highlight, пустые Highlight — системные).
		/// </summary>
		void CellColors(int gridRow, out Color back, out Color fore, out TextAlignEnum align)
		{
			DataGridViewRow gr = base.Rows[gridRow];
			var row = gr.Tag as Row;
			CellStyle s = row != null && row.Style != null ? row.Style : _styles.Normal;
			back = Or(s.BackColor, Or(_styles.Normal.BackColor, SystemColors.Window));
			fore = Or(s.ForeColor, Or(_styles.Normal.ForeColor, SystemColors.WindowText));
			align = s.textAlign ?? _styles.Normal.textAlign ?? TextAlignEnum.LeftCenter;
			Color hiBack = Or(_styles.Highlight.BackColor, SystemColors.Highlight);
			Color hiFore = Or(_styles.Highlight.ForeColor, SystemColors.HighlightText);
			if (gr == _cursor)
			{
				back = Or(_styles.Focus.BackColor, hiBack);
				fore = Or(_styles.Focus.ForeColor, hiFore);
			}
			else if (row != null && row.selected)
			{
				back = hiBack;
				fore = hiFore;
			}
		}

		// Ячейки данных сетка рисует сама (цвета стилей, узлы дерева); при DrawMode = OwnerDraw сначала
		// их получает обработчик OwnerDrawCell.
		protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
		{
			base.OnCellPainting(e);
			if (e.Handled || e.RowIndex < 0 || e.ColumnIndex < 0) return;
			e.Handled = true;
			if (DrawMode == DrawModeEnum.OwnerDraw && OwnerDrawCell != null)
			{
				var args = new OwnerDrawCellEventArgs(this, e, e.RowIndex + _rows.Fixed, e.ColumnIndex + _cols.Fixed);
				OwnerDrawCell(this, args);
				if (args.Drawn) return;
			}
			PaintCell(e, DrawCellFlags.Background | DrawCellFlags.Border | DrawCellFlags.Content);
		}

		internal void PaintCell(DataGridViewCellPaintingEventArgs e, DrawCellFlags flags)
		{
			Color back, fore;
			TextAlignEnum align;
			CellColors(e.RowIndex, out back, out fore, out align);
			Rectangle b = e.CellBounds;
			if ((flags & DrawCellFlags.Background) != 0)
				using (var brush = new SolidBrush(back)) e.Graphics.FillRectangle(brush, b);
			if ((flags & DrawCellFlags.Border) != 0) e.Paint(e.ClipBounds, DataGridViewPaintParts.Border);
			if ((flags & DrawCellFlags.Content) == 0) return;
			int x = b.X + 2, mid = b.Y + b.Height / 2;
			var info = base.Rows[e.RowIndex].Tag as Row;
			if (e.ColumnIndex + _cols.Fixed == _tree.Column && info != null && info.isNode)
			{
				// узел дерева: отступ по уровню, кнопка +/- при потомках, картинка узла
				x += info.level * _tree.Indent;
				if (LastDescendant(e.RowIndex) > e.RowIndex)
				{
					var box = new Rectangle(x + (_tree.Indent - 9) / 2, mid - 4, 8, 8);
					using (var pen = new Pen(_tree.LineColor))
					{
						e.Graphics.DrawRectangle(pen, box);
						e.Graphics.DrawLine(pen, box.Left + 2, mid, box.Right - 2, mid);
						if (info.collapsed) e.Graphics.DrawLine(pen, box.Left + box.Width / 2, box.Top + 2, box.Left + box.Width / 2, box.Bottom - 2);
					}
				}
				x += _tree.Indent;
				if (info.image != null)
				{
					int h = Math.Min(info.image.Height, b.Height - 2), w = info.image.Width * h / Math.Max(1, info.image.Height);
					e.Graphics.DrawImage(info.image, x, mid - h / 2, w, h);
					x += w + 2;
				}
			}
			var flagsText = TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.SingleLine |
				(align == TextAlignEnum.CenterCenter ? TextFormatFlags.HorizontalCenter : TextFormatFlags.Left);
			TextRenderer.DrawText(e.Graphics, Convert.ToString(e.FormattedValue), e.CellStyle.Font ?? Font,
				new Rectangle(x, b.Y, Math.Max(0, b.Right - x - 2), b.Height), fore, flagsText);
		}

		// Щелчок по кнопке узла сворачивает или разворачивает его; в режиме ListBox щелчок по строке
		// отмечает её или снимает отметку.
		protected override void OnCellMouseClick(DataGridViewCellMouseEventArgs e)
		{
			base.OnCellMouseClick(e);
			if (e.RowIndex < 0 || e.Button != MouseButtons.Left) return;
			Row row = RowOf(base.Rows[e.RowIndex]);
			if (e.ColumnIndex + _cols.Fixed == _tree.Column && row.isNode)
			{
				int x = 2 + row.level * _tree.Indent;
				if (e.X >= x && e.X < x + _tree.Indent)
				{
					if (LastDescendant(e.RowIndex) > e.RowIndex) row.Node.Collapsed = !row.collapsed;
					return;
				}
			}
			if (_selectionMode == SelectionModeEnum.ListBox) row.Selected = !row.selected;
		}

		protected override void OnCurrentCellChanged(EventArgs e)
		{
			base.OnCurrentCellChanged(e);
			if (!_syncing && CurrentCell != null) SetCursor(CurrentCell.OwningRow, false);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			if (_redraw) base.OnPaint(e);
		}
	}

	public class C1FlexGrid : C1FlexGridBase
	{
	}
}
