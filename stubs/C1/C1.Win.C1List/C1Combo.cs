// Заменитель списка ComponentOne C1Combo (сборка C1.Win.C1List; в NuGet её нет).
// Элемент WinForms на основе ComboBox только с теми членами, которые вызывают формы 002 (интервалы дат,
// знак и сохранённые фильтры диалога фильтра). Строки списка — многостолбцовые: AddItem делит строку по
// AddItemSeparator на AddItemCols столбцов, DataSource (DataTable) даёт столбцы таблицы. В поле видно
// значение столбца DisplayMember (по подписи столбца), без него — столбца 0; раскрытый список рисует
// столбцы по ширинам Splits(0).DisplayColumns, столбцы нулевой ширины не видны.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Win.C1List
{
	public enum ComboStyleEnum { DropdownList }
	public enum DataModeEnum { Normal, AddItem }
	public enum DropdownPositionEnum { Popup }
	public enum LineStyleEnum { None }

	/// <summary>Столбец списка; Value — значение в выбранной строке (Nothing, если строка не выбрана).</summary>
	public class C1DataColumn
	{
		readonly C1Combo _combo;
		internal readonly int Index;
		internal int width = -1;
		internal C1DataColumn(C1Combo combo, int index, string caption) { _combo = combo; Index = index; Caption = caption; }
		public string Caption { get; set; }
		public object Value { get { return _combo.CellValue(_combo.SelectedIndex, Index); } }
	}

	public class C1DataColumnCollection : IEnumerable
	{
		internal readonly List<C1DataColumn> List = new List<C1DataColumn>();
		public int Count { get { return List.Count; } }
		public C1DataColumn this[int index] { get { return List[index]; } }
		public IEnumerator GetEnumerator() { return List.GetEnumerator(); }
	}

	/// <summary>Ширина столбца в раскрытом списке; 0 прячет столбец.</summary>
	public class C1DisplayColumn
	{
		readonly C1DataColumn _column;
		internal C1DisplayColumn(C1DataColumn column) { _column = column; }
		public int Width { get { return _column.width; } set { _column.width = value; } }
	}

	public class C1DisplayColumnCollection
	{
		readonly C1Combo _combo;
		internal C1DisplayColumnCollection(C1Combo combo) { _combo = combo; }
		public C1DisplayColumn this[int index] { get { return new C1DisplayColumn(_combo.Columns[index]); } }
	}

	public class ListSplit
	{
		internal ListSplit(C1Combo combo) { DisplayColumns = new C1DisplayColumnCollection(combo); }
		public C1DisplayColumnCollection DisplayColumns { get; private set; }
	}

	public class ListSplitCollection
	{
		readonly ListSplit _split;
		internal ListSplitCollection(C1Combo combo) { _split = new ListSplit(combo); }
		/// <summary>Список показывается одной частью: есть только Splits(0).</summary>
		public ListSplit this[int index]
		{
			get
			{
				if (index != 0) throw new ArgumentOutOfRangeException("index");
				return _split;
			}
		}
	}

	/// <summary>Цвета строк раскрытого списка (обычной и выбранной); пустой цвет — системный.</summary>
	public class ListItemStyle
	{
		public Color BackColor { get; set; }
		public Color ForeColor { get; set; }
	}

	public class RowDividerLine
	{
		public Color Color { get; set; }
		public LineStyleEnum Style { get; set; }
	}

	public class C1Combo : ComboBox, ISupportInitialize
	{
		/// <summary>Строка списка: значения столбцов; в поле и при поиске видна как значение столбца показа.</summary>
		sealed class ListRow
		{
			readonly C1Combo _combo;
			internal readonly object[] Values;
			internal ListRow(C1Combo combo, object[] values) { _combo = combo; Values = values; }
			public override string ToString() { return _combo.DisplayText(Values); }
		}

		readonly C1DataColumnCollection _columns = new C1DataColumnCollection();
		readonly ListSplitCollection _splits;
		readonly List<Image> _images = new List<Image>();
		object _dataSource;
		string _displayMember = string.Empty, _lastText = string.Empty;
		bool _opening;

		public C1Combo()
		{
			_splits = new ListSplitCollection(this);
			DropDownStyle = ComboBoxStyle.DropDownList;
			base.DrawMode = DrawMode.OwnerDrawFixed;
			Style = new ListItemStyle();
			SelectedStyle = new ListItemStyle();
			RowDivider = new RowDividerLine();
			AddItemSeparator = ';';
			SetColumns(1, null);
		}

		/// <summary>Поднимается перед раскрытием списка; Cancel оставляет его закрытым.</summary>
		public event CancelEventHandler BeforeOpen;

		public C1DataColumnCollection Columns { get { return _columns; } }
		public ListSplitCollection Splits { get { return _splits; } }
		public List<Image> Images { get { return _images; } }
		public ListItemStyle Style { get; private set; }
		public ListItemStyle SelectedStyle { get; private set; }
		public RowDividerLine RowDivider { get; private set; }

		public char AddItemSeparator { get; set; }
		/// <summary>
		/// DataMode, DropdownPosition, RowDivider, the header, footer, caption and matching flags,
		/// the heights and colours, CharacterCasing and MatchEntryTimeout are only stored here;
		/// nothing in this stub reads them. ExtendRightColumn and AddItemSeparator are the
		/// exceptions. In C1List these settings change how the drop-down is drawn and how typed
		/// input is matched.
		/// </summary>
		public DataModeEnum DataMode { get; set; }
		public DropdownPositionEnum DropdownPosition { get; set; }
		public bool ColumnHeaders { get; set; }
		public bool ColumnFooters { get; set; }
		public bool ExtendRightColumn { get; set; }
		public bool LimitToList { get; set; }
		public bool AutoCompletion { get; set; }
		public bool SuperBack { get; set; }
		public bool AllowSort { get; set; }
		public bool AutoDropDown { get; set; }
		public string Caption { get; set; }
		public int CaptionHeight { get; set; }
		public int ColumnCaptionHeight { get; set; }
		public int ColumnFooterHeight { get; set; }
		public int ContentHeight { get; set; }
		public int EditorHeight { get; set; }
		public Color DeadAreaBackColor { get; set; }
		public Color RowSubDividerColor { get; set; }
		public CharacterCasing CharacterCasing { get; set; }
		public long MatchEntryTimeout { get; set; }
		/// <summary>Сохранённая дизайнером раскладка; заменитель её только хранит.</summary>
		public string PropBag { get; set; }
		/// <summary>
		/// Hides ComboBox.ValueMember and is only stored, so the base ComboBox never sees it and no
		/// value column is chosen from it here. In C1List it names the column that gives the
		/// selected value.
		/// </summary>
		public new string ValueMember { get; set; }

		public ComboStyleEnum ComboStyle
		{
			// The getter always gives DropdownList and the setter ignores its value, so the list
			// never accepts typed text. In C1List the style that is set is kept, and DropdownCombo
			// and SimpleCombo allow typing.
			get { return ComboStyleEnum.DropdownList; }
			set { DropDownStyle = ComboBoxStyle.DropDownList; }
		}
		public Font EditorFont { get { return Font; } set { Font = value; } }
		public Color EditorBackColor { get { return BackColor; } set { BackColor = value; } }
		public Color EditorForeColor { get { return ForeColor; } set { ForeColor = value; } }
		public Cursor MouseCursor { get { return Cursor; } set { Cursor = value; } }

		/// <summary>Подпись столбца, значение которого видно в поле.</summary>
		public new string DisplayMember
		{
			get { return _displayMember; }
			set { _displayMember = value ?? string.Empty; Invalidate(); OnTextChanged(EventArgs.Empty); }
		}

		/// <summary>Число столбцов строк, добавляемых AddItem.</summary>
		public int AddItemCols
		{
			get { return _columns.Count; }
			set { if (value != _columns.Count) SetColumns(Math.Max(1, value), null); }
		}

		/// <summary>Текущий столбец; ColumnWidth — его ширина в раскрытом списке.</summary>
		public int Col { get; set; }
		public int ColumnWidth
		{
			get { return _columns[Col].width; }
			set { _columns[Col].width = value; }
		}

		public int ListCount { get { return Items.Count; } }

		public new object DataSource
		{
			get { return _dataSource; }
			set
			{
				var view = value as DataView ?? (value is DataTable ? ((DataTable)value).DefaultView : null);
				// Only a DataTable or a DataView is accepted; anything else throws
				// NotSupportedException. C1List also binds to other list sources.
				if (value != null && view == null) throw new NotSupportedException("Источник данных списка — DataTable или DataView.");
				_dataSource = value;
				BeginUpdate();
				Items.Clear();
				if (view != null)
				{
					var captions = new List<string>();
					foreach (DataColumn dc in view.Table.Columns) captions.Add(dc.ColumnName);
					SetColumns(captions.Count, captions);
					// Rows are copied into Items once, when the source is set, so later changes to
					// the table do not appear until DataSource is set again. A bound C1List
					// follows such changes.
					foreach (DataRowView rv in view) Items.Add(new ListRow(this, rv.Row.ItemArray));
				}
				EndUpdate();
				OnTextChanged(EventArgs.Empty);
			}
		}

		/// <summary>В списке без ввода текст выбирает строку с таким значением столбца показа.</summary>
		public override string Text
		{
			get { return base.Text; }
			set
			{
				if (DropDownStyle == ComboBoxStyle.DropDownList) SelectedIndex = string.IsNullOrEmpty(value) ? -1 : FindString(value);
				else base.Text = value;
			}
		}

		/// <summary>Добавляет строку; её столбцы разделены AddItemSeparator.</summary>
		public void AddItem(string item)
		{
			var parts = (item ?? string.Empty).Split(new[] { AddItemSeparator }, _columns.Count);
			var values = new object[_columns.Count];
			for (int i = 0; i < values.Length; i++) values[i] = i < parts.Length ? parts[i] : string.Empty;
			Items.Add(new ListRow(this, values));
		}

		public void ClearItems()
		{
			Items.Clear();
			OnTextChanged(EventArgs.Empty);
		}

		public void ClearSelected() { SelectedIndex = -1; }

		// Пока дизайнер задаёт свойства, список не перерисовывается.
		void ISupportInitialize.BeginInit() { BeginUpdate(); }
		void ISupportInitialize.EndInit() { EndUpdate(); }

		/// <summary>Номер строки, в которой значение столбца показа совпадает с s (без учёта регистра), или -1.</summary>
		public new int FindString(string s) { return FindString(s, 0, DisplayIndex()); }

		/// <summary>Номер первой с start строки, в которой значение столбца col совпадает с s, или -1.</summary>
		public int FindString(string s, int start, int col)
		{
			for (int i = Math.Max(0, start); i < Items.Count; i++)
				if (string.Equals(Convert.ToString(CellValue(i, col)), s, StringComparison.OrdinalIgnoreCase)) return i;
			return -1;
		}

		public void OpenCombo()
		{
			if (!RaiseBeforeOpen()) return;
			if (!IsHandleCreated || !Visible) return;
			_opening = true;
			try { DroppedDown = true; }
			finally { _opening = false; }
		}

		public void CloseCombo()
		{
			if (DroppedDown) DroppedDown = false;
		}

		internal object CellValue(int row, int col)
		{
			if (row < 0 || row >= Items.Count) return null;
			var values = ((ListRow)Items[row]).Values;
			return col >= 0 && col < values.Length ? values[col] : null;
		}

		int DisplayIndex()
		{
			foreach (var c in _columns.List)
				if (string.Equals(c.Caption, _displayMember, StringComparison.OrdinalIgnoreCase)) return c.Index;
			return 0;
		}

		string DisplayText(object[] values)
		{
			int i = DisplayIndex();
			return i < values.Length ? Convert.ToString(values[i]) : string.Empty;
		}

		void SetColumns(int count, IList<string> captions)
		{
			_columns.List.Clear();
			for (int i = 0; i < count; i++) _columns.List.Add(new C1DataColumn(this, i, captions != null ? captions[i] : string.Empty));
			Col = 0;
		}

		bool RaiseBeforeOpen()
		{
			var e = new CancelEventArgs();
			if (BeforeOpen != null) BeforeOpen(this, e);
			return !e.Cancel;
		}

		protected override void OnDropDown(EventArgs e)
		{
			if (!_opening && !RaiseBeforeOpen())
			{
				BeginInvoke(new MethodInvoker(CloseCombo));
				return;
			}
			base.OnDropDown(e);
		}

		// TextChanged приходит при каждой смене видимого текста — и при выборе строки, и при очистке.
		protected override void OnSelectedIndexChanged(EventArgs e)
		{
			base.OnSelectedIndexChanged(e);
			OnTextChanged(EventArgs.Empty);
		}

		protected override void OnTextChanged(EventArgs e)
		{
			string text = Text;
			if (text == _lastText) return;
			_lastText = text;
			base.OnTextChanged(e);
		}

		protected override void OnDrawItem(DrawItemEventArgs e)
		{
			bool selected = (e.State & DrawItemState.Selected) != 0;
			ListItemStyle st = selected ? SelectedStyle : Style;
			Color back = !st.BackColor.IsEmpty ? st.BackColor : selected ? SystemColors.Highlight : BackColor;
			Color fore = !st.ForeColor.IsEmpty ? st.ForeColor : selected ? SystemColors.HighlightText : ForeColor;
			using (var brush = new SolidBrush(back)) e.Graphics.FillRectangle(brush, e.Bounds);
			if (e.Index < 0 || e.Index >= Items.Count) return;
			const TextFormatFlags flags = TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix;
			var values = ((ListRow)Items[e.Index]).Values;
			if ((e.State & DrawItemState.ComboBoxEdit) != 0 || values.Length == 1)
			{
				TextRenderer.DrawText(e.Graphics, DisplayText(values), e.Font, e.Bounds, fore, flags);
				return;
			}
			var shown = _columns.List.FindAll(c => c.width != 0);
			int x = e.Bounds.X;
			for (int i = 0; i < shown.Count; i++)
			{
				var c = shown[i];
				int w = c.width > 0 ? c.width : e.Bounds.Width / shown.Count;
				if (i == shown.Count - 1 && ExtendRightColumn) w = Math.Max(w, e.Bounds.Right - x);
				TextRenderer.DrawText(e.Graphics, Convert.ToString(values[c.Index]), e.Font, new Rectangle(x, e.Bounds.Y, w, e.Bounds.Height), fore, flags);
				x += w;
			}
		}
	}
}
