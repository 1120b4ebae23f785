// Заменитель Microsoft Excel (COM-сервер "Excel.Application"): диапазон ячеек, его шрифт, границы и заливка.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
using HAlign = NPOI.SS.UserModel.HorizontalAlignment;
using VAlign = NPOI.SS.UserModel.VerticalAlignment;

namespace Excel {
	/// <summary>
	/// Диапазон ячеек (прямоугольник, номера строк и столбцов с 1).
	/// </summary>
	public class Range {
		/// <summary>
		/// Горизонтальное выравнивание: константы Excel (xlGeneral, xlLeft, xlCenter, xlRight...).
		/// </summary>
		static readonly Dictionary<int, HAlign> Horizontal = new Dictionary<int, HAlign> {
			{ 1, HAlign.General }, { -4131, HAlign.Left }, { -4108, HAlign.Center }, { -4152, HAlign.Right },
			{ 5, HAlign.Fill }, { -4130, HAlign.Justify }, { 7, HAlign.CenterSelection }, { -4117, HAlign.Distributed }
		};

		/// <summary>
		/// Вертикальное выравнивание: xlTop, xlCenter, xlBottom, xlJustify, xlDistributed.
		/// </summary>
		static readonly Dictionary<int, VAlign> Vertical = new Dictionary<int, VAlign> {
			{ -4160, VAlign.Top }, { -4108, VAlign.Center }, { -4107, VAlign.Bottom },
			{ -4130, VAlign.Justify }, { -4117, VAlign.Distributed }
		};

		internal readonly Worksheet Worksheet;
		internal readonly int Row1, Column1, Row2, Column2;

		/// <summary>
		/// Диапазон - коллекция строк (Count считает строки).
		/// </summary>
		readonly bool _rows;

		internal Range(Worksheet worksheet, int row1, int column1, int row2, int column2, bool rows) {
			Worksheet = worksheet;
			Row1 = row1;
			Column1 = column1;
			Row2 = row2;
			Column2 = column2;
			_rows = rows;
		}

		Workbook Workbook {
			get { return Worksheet.Workbook; }
		}

		ISheet Sheet {
			get { return Worksheet.Sheet; }
		}

		#region Значения

		/// <summary>
		/// Значение: у одной ячейки - число, строка, дата, логическое или null; у нескольких - массив [строка, столбец] с 1.
		/// Присвоенная строка, похожая на число, становится числом (кроме ячеек текстового формата "@"),
		/// строка с "=" - формулой; null и DBNull очищают ячейку.
		/// </summary>
		public object Value {
			get {
				if (Row1 == Row2 && Column1 == Column2) {
					return Cells.GetValue(Workbook, GetCell(Row1, Column1));
				}
				var values = (object[,])Array.CreateInstance(typeof(object),
					new[] { Row2 - Row1 + 1, Column2 - Column1 + 1 }, new[] { 1, 1 });
				for (int row = Row1; row <= Row2; row++) {
					for (int column = Column1; column <= Column2; column++) {
						values[row - Row1 + 1, column - Column1 + 1] = Cells.GetValue(Workbook, GetCell(row, column));
					}
				}
				return values;
			}
			set {
				foreach (var cell in Each(true)) {
					Cells.SetValue(Workbook, cell, value);
				}
				Workbook.Touch();
			}
		}

		/// <summary>
		/// Текст левой верхней ячейки, как он показан по её формату.
		/// </summary>
		public string Text {
			get {
				var cell = GetCell(Row1, Column1);
				return cell == null
					? ""
					: new DataFormatter(Application.Regional).FormatCellValue(cell, Cells.Evaluator(Workbook));
			}
		}

		/// <summary>
		/// Формула (A1) левой верхней ячейки или её значение; присваивается всем ячейкам.
		/// </summary>
		public object Formula {
			get {
				var cell = GetCell(Row1, Column1);
				return cell != null && cell.CellType == CellType.Formula ? "=" + cell.CellFormula : Cells.Constant(Workbook, cell);
			}
			set {
				foreach (var cell in Each(true)) {
					Cells.SetValue(Workbook, cell, value);
				}
				Workbook.Touch();
			}
		}

		/// <summary>
		/// Формула в нотации R1C1 (ссылки относительно своей ячейки).
		/// </summary>
		public object FormulaR1C1 {
			get {
				var cell = GetCell(Row1, Column1);
				return cell != null && cell.CellType == CellType.Formula
					? "=" + Cells.ToR1C1(cell.CellFormula, Row1, Column1)
					: Cells.Constant(Workbook, cell);
			}
			set {
				string text = value as string;
				foreach (var cell in Each(true)) {
					Cells.SetValue(Workbook, cell, text != null && text.StartsWith("=")
						? "=" + Cells.FromR1C1(text.Substring(1), cell.RowIndex + 1, cell.ColumnIndex + 1)
						: value);
				}
				Workbook.Touch();
			}
		}

		/// <summary>
		/// Очистить содержимое, форматы и объединения; целые строки удаляются с листа.
		/// </summary>
		public void Clear() {
			bool wholeRows = Column1 == 1 && Column2 == Worksheet.MaxColumns;
			int lastRow = Math.Min(Row2, Sheet.LastRowNum + 1);
			for (int rowNumber = Row1; rowNumber <= lastRow; rowNumber++) {
				var row = Sheet.GetRow(rowNumber - 1);
				if (row == null) {
					continue;
				}
				if (wholeRows) {
					Sheet.RemoveRow(row);
					continue;
				}
				for (int column = Column1; column <= Math.Min(Column2, (int)row.LastCellNum); column++) {
					var cell = row.GetCell(column - 1);
					if (cell != null) {
						row.RemoveCell(cell);
					}
				}
			}
			Unmerge();
			Workbook.Touch();
		}

		#endregion

		#region Размеры и выбор

		/// <summary>
		/// Количество ячеек (у коллекции строк - строк).
		/// </summary>
		public int Count {
			get {
				long rows = Row2 - Row1 + 1;
				return checked((int)(_rows ? rows : rows * (Column2 - Column1 + 1)));
			}
		}

		/// <summary>
		/// Строки диапазона.
		/// </summary>
		public Range Rows {
			get { return new Range(Worksheet, Row1, Column1, Row2, Column2, true); }
		}

		/// <summary>
		/// Номер первой строки.
		/// </summary>
		public int Row {
			get { return Row1; }
		}

		/// <summary>
		/// Особые ячейки: заменитель знает xlCellTypeLastCell (11) - последнюю строку и столбец, занятые на листе.
		/// </summary>
		public Range SpecialCells(object type) {
			return SpecialCells(type, null);
		}

		/// <summary>
		/// Особые ячейки с отбором по значению (для xlCellTypeLastCell значение не нужно).
		/// </summary>
		public Range SpecialCells(object type, object value) {
			if (Convert.ToInt32(type) != 11) {
				throw new ArgumentException("SpecialCells: заменитель Excel знает только xlCellTypeLastCell (11)", "type");
			}
			var used = Worksheet.UsedRange;
			return new Range(Worksheet, used.Row2, used.Column2, used.Row2, used.Column2, false);
		}

		/// <summary>
		/// Выбрать диапазон: лист становится активным, левая верхняя ячейка - активной.
		/// </summary>
		public void Select() {
			Workbook.Book.SetActiveSheet(Workbook.Book.GetSheetIndex(Sheet));
			Sheet.IsSelected = true;
			Sheet.ActiveCell = new CellAddress(Row1 - 1, Column1 - 1);
		}

		/// <summary>
		/// Ширина столбцов в символах.
		/// </summary>
		public double ColumnWidth {
			get { return Sheet.GetColumnWidth(Column1 - 1) / 256; }
			set {
				for (int column = Column1; column <= LastColumn(); column++) {
					Sheet.SetColumnWidth(column - 1, Math.Min(value, 255) * 256);
				}
				Workbook.Touch();
			}
		}

		/// <summary>
		/// Высота строк в пунктах.
		/// </summary>
		public double RowHeight {
			get {
				var row = Sheet.GetRow(Row1 - 1);
				return row == null ? Sheet.DefaultRowHeightInPoints : row.HeightInPoints;
			}
			set {
				for (int rowNumber = Row1; rowNumber <= LastRow(); rowNumber++) {
					var row = Sheet.GetRow(rowNumber - 1) ?? Sheet.CreateRow(rowNumber - 1);
					row.HeightInPoints = (float)value;
				}
				Workbook.Touch();
			}
		}

		#endregion

		#region Формат

		/// <summary>
		/// Формат чисел ("General", "@", "dd.mm.yy"...).
		/// </summary>
		public object NumberFormat {
			get { return Style.GetDataFormatString(); }
			set {
				string format = Convert.ToString(value);
				short index = Workbook.Book.CreateDataFormat().GetFormat(format);
				Restyle("format:" + format, style => style.DataFormat = index);
			}
		}

		/// <summary>
		/// Горизонтальное выравнивание (константа Excel).
		/// </summary>
		public object HorizontalAlignment {
			get { return Cells.Code(Horizontal, Style.Alignment); }
			set {
				var alignment = Cells.FromCode(Horizontal, value, "HorizontalAlignment");
				Restyle("halign:" + alignment, style => style.Alignment = alignment);
			}
		}

		/// <summary>
		/// Вертикальное выравнивание (константа Excel).
		/// </summary>
		public object VerticalAlignment {
			get { return Cells.Code(Vertical, Style.VerticalAlignment); }
			set {
				var alignment = Cells.FromCode(Vertical, value, "VerticalAlignment");
				Restyle("valign:" + alignment, style => style.VerticalAlignment = alignment);
			}
		}

		/// <summary>
		/// Перенос текста.
		/// </summary>
		public bool WrapText {
			get { return Style.WrapText; }
			set { Restyle("wrap:" + value, style => style.WrapText = value); }
		}

		/// <summary>
		/// Объединение ячеек: при объединении остаётся значение левой верхней ячейки.
		/// </summary>
		public object MergeCells {
			get { return Sheet.MergedRegions.Any(region => region.IsInRange(Row1 - 1, Column1 - 1)); }
			set {
				Unmerge();
				if (Convert.ToBoolean(value) && (Row1 != Row2 || Column1 != Column2)) {
					foreach (var cell in Each(false)) {
						if (cell.RowIndex != Row1 - 1 || cell.ColumnIndex != Column1 - 1) {
							cell.SetBlank();
						}
					}
					Sheet.AddMergedRegion(new CellRangeAddress(Row1 - 1, Row2 - 1, Column1 - 1, Column2 - 1));
				}
				Workbook.Touch();
			}
		}

		/// <summary>
		/// Границы ячеек.
		/// </summary>
		public Borders Borders {
			get { return new Borders(this); }
		}

		/// <summary>
		/// Заливка ячеек.
		/// </summary>
		public Interior Interior {
			get { return new Interior(this); }
		}

		/// <summary>
		/// Шрифт ячеек.
		/// </summary>
		public Font Font {
			get { return new Font(this, 0, 0); }
		}

		/// <summary>
		/// Символы текста ячейки: Characters(начало с 1, длина).
		/// </summary>
		[IndexerName("Characters")]
		public Characters this[int start, int length] {
			get { return new Characters(this, start, length); }
		}

		#endregion

		#region Ячейки диапазона

		/// <summary>
		/// Стиль левой верхней ячейки.
		/// </summary>
		internal ICellStyle Style {
			get {
				var cell = GetCell(Row1, Column1);
				if (cell != null) {
					return cell.CellStyle;
				}
				// Стиль ячеек по умолчанию: в xls - 15-я запись XF, в xlsx - первая.
				return Workbook.Book.GetCellStyleAt(Workbook.Book is HSSFWorkbook ? 15 : 0);
			}
		}

		internal ICell GetCell(int row, int column) {
			var sheetRow = Sheet.GetRow(row - 1);
			return sheetRow == null ? null : sheetRow.GetCell(column - 1);
		}

		/// <summary>
		/// Ячейки диапазона по строкам; create - создавать недостающие. Целые строки и столбцы
		/// ограничиваются занятой частью листа.
		/// </summary>
		internal IEnumerable<ICell> Each(bool create) {
			int lastRow = LastRow(), lastColumn = LastColumn();
			for (int rowNumber = Row1; rowNumber <= lastRow; rowNumber++) {
				var row = Sheet.GetRow(rowNumber - 1);
				if (row == null) {
					if (!create) {
						continue;
					}
					row = Sheet.CreateRow(rowNumber - 1);
				}
				for (int column = Column1; column <= lastColumn; column++) {
					var cell = row.GetCell(column - 1);
					if (cell == null) {
						if (!create) {
							continue;
						}
						cell = row.CreateCell(column - 1);
					}
					yield return cell;
				}
			}
		}

		int LastRow() {
			return Row2 == Worksheet.MaxRows ? Math.Min(Row2, Worksheet.UsedRange.Row2) : Row2;
		}

		int LastColumn() {
			return Column2 == Worksheet.MaxColumns ? Math.Min(Column2, Worksheet.UsedRange.Column2) : Column2;
		}

		/// <summary>
		/// Сменить стиль всех ячеек диапазона.
		/// </summary>
		internal void Restyle(string change, Action<ICellStyle> apply) {
			foreach (var cell in Each(true)) {
				Workbook.Restyle(cell, change, apply);
			}
			Workbook.Touch();
		}

		/// <summary>
		/// Снять объединения, задевающие диапазон.
		/// </summary>
		void Unmerge() {
			var range = new CellRangeAddress(Row1 - 1, Row2 - 1, Column1 - 1, Column2 - 1);
			for (int i = Sheet.NumMergedRegions - 1; i >= 0; i--) {
				if (Sheet.GetMergedRegion(i).Intersects(range)) {
					Sheet.RemoveMergedRegion(i);
				}
			}
		}

		/// <summary>
		/// Диапазон по адресу A1.
		/// </summary>
		internal static Range Parse(Worksheet worksheet, string address) {
			var parts = address.Replace("$", "").Split(':');
			int row1, column1, row2, column2;
			ParseCell(worksheet, parts[0], true, out row1, out column1);
			ParseCell(worksheet, parts[parts.Length - 1], false, out row2, out column2);
			return new Range(worksheet, Math.Min(row1, row2), Math.Min(column1, column2),
				Math.Max(row1, row2), Math.Max(column1, column2), false);
		}

		static void ParseCell(Worksheet worksheet, string text, bool first, out int row, out int column) {
			var match = Regex.Match(text.Trim(), "^([A-Za-z]{0,3})([0-9]*)$");
			if (!match.Success || match.Length == 0) {
				throw new ArgumentException("Неверный адрес диапазона: " + text);
			}
			string letters = match.Groups[1].Value, digits = match.Groups[2].Value;
			column = letters.Length == 0
				? (first ? 1 : worksheet.MaxColumns)
				: CellReference.ConvertColStringToIndex(letters.ToUpperInvariant()) + 1;
			row = digits.Length == 0 ? (first ? 1 : worksheet.MaxRows) : int.Parse(digits);
		}

		#endregion
	}

	/// <summary>
	/// Границы ячеек диапазона.
	/// </summary>
	public class Borders {
		/// <summary>
		/// Тип линии: константы Excel (xlContinuous=1, xlDash, xlDot, xlDouble, xlLineStyleNone...).
		/// </summary>
		static readonly Dictionary<int, BorderStyle> LineStyles = new Dictionary<int, BorderStyle> {
			{ 1, BorderStyle.Thin }, { -4115, BorderStyle.Dashed }, { -4118, BorderStyle.Dotted },
			{ -4119, BorderStyle.Double }, { 4, BorderStyle.DashDot }, { 5, BorderStyle.DashDotDot },
			{ 13, BorderStyle.SlantedDashDot }, { -4142, BorderStyle.None }
		};

		readonly Range _range;

		internal Borders(Range range) {
			_range = range;
		}

		/// <summary>
		/// Тип линии всех границ каждой ячейки.
		/// </summary>
		public object LineStyle {
			get { return Cells.Code(LineStyles, _range.Style.BorderTop); }
			set {
				var border = Cells.FromCode(LineStyles, value, "LineStyle");
				_range.Restyle("border:" + border, style => {
					style.BorderTop = border;
					style.BorderBottom = border;
					style.BorderLeft = border;
					style.BorderRight = border;
				});
			}
		}
	}

	/// <summary>
	/// Заливка ячеек диапазона.
	/// </summary>
	public class Interior {
		readonly Range _range;

		internal Interior(Range range) {
			_range = range;
		}

		/// <summary>
		/// Цвет заливки: красный + зелёный * 256 + синий * 65536 (без заливки - белый).
		/// </summary>
		public object Color {
			get {
				var rgb = Cells.GetFill(_range.Worksheet.Workbook.Book, _range.Style);
				return rgb == null ? 0xFFFFFF : rgb[0] + rgb[1] * 256 + rgb[2] * 65536;
			}
			set {
				int color = Convert.ToInt32(value);
				var rgb = new[] { (byte)(color & 0xFF), (byte)(color >> 8 & 0xFF), (byte)(color >> 16 & 0xFF) };
				_range.Restyle("fill:" + color, style => Cells.SetFill(_range.Worksheet.Workbook.Book, style, rgb));
			}
		}
	}

	/// <summary>
	/// Символы текста ячейки.
	/// </summary>
	public class Characters {
		readonly Range _range;
		readonly int _start, _length;

		internal Characters(Range range, int start, int length) {
			_range = range;
			_start = start;
			_length = length;
		}

		/// <summary>
		/// Шрифт этих символов.
		/// </summary>
		public Font Font {
			get { return new Font(_range, _start, _length); }
		}
	}

	/// <summary>
	/// Шрифт ячеек диапазона или части текста ячейки.
	/// </summary>
	public class Font {
		readonly Range _range;

		/// <summary>
		/// Часть текста (начало с 1, длина); длина 0 - шрифт ячеек целиком.
		/// </summary>
		readonly int _start, _length;

		internal Font(Range range, int start, int length) {
			_range = range;
			_start = start;
			_length = length;
		}

		IWorkbook Book {
			get { return _range.Worksheet.Workbook.Book; }
		}

		public string Name {
			get { return Current.FontName; }
			set { Change("name:" + value, font => _range.Worksheet.Workbook.GetFont(font, name: value)); }
		}

		/// <summary>
		/// Размер в пунктах (читается целым).
		/// </summary>
		public object Size {
			get { return (int)Current.FontHeightInPoints; }
			set {
				double size = Convert.ToDouble(value);
				Change("size:" + size, font => _range.Worksheet.Workbook.GetFont(font, size: size));
			}
		}

		public bool Bold {
			get { return Current.IsBold; }
			set { Change("bold:" + value, font => _range.Worksheet.Workbook.GetFont(font, bold: value)); }
		}

		public bool Italic {
			get { return Current.IsItalic; }
			set { Change("italic:" + value, font => _range.Worksheet.Workbook.GetFont(font, italic: value)); }
		}

		/// <summary>
		/// Цвет по палитре Excel (1-56; xlColorIndexAutomatic=-4105).
		/// </summary>
		public object ColorIndex {
			get {
				short color = Current.Color;
				return color >= 8 && color <= 63 ? color - 7 : -4105;
			}
			set {
				int index = Convert.ToInt32(value);
				// Автоматический цвет: в xls - 0x7FFF, в xlsx - индекс Automatic.
				short color = index >= 1 && index <= 56
					? (short)(index + 7)
					: Book is HSSFWorkbook ? (short)0x7FFF : IndexedColors.Automatic.Index;
				Change("color:" + color, font => _range.Worksheet.Workbook.GetFont(font, color: color));
			}
		}

		/// <summary>
		/// Начертание: "Regular", "Bold", "Italic", "Bold Italic" (или по-русски: "обычный", "полужирный", "курсив").
		/// </summary>
		public object FontStyle {
			get {
				var font = Current;
				return font.IsBold ? (font.IsItalic ? "Bold Italic" : "Bold") : (font.IsItalic ? "Italic" : "Regular");
			}
			set {
				string text = Convert.ToString(value).ToLowerInvariant();
				bool bold = text.Contains("bold") || text.Contains("жирн");
				bool italic = text.Contains("italic") || text.Contains("курсив");
				Change("style:" + bold + italic,
					font => _range.Worksheet.Workbook.GetFont(font, bold: bold, italic: italic));
			}
		}

		/// <summary>
		/// Шрифт левой верхней ячейки (или первого символа части текста).
		/// </summary>
		IFont Current {
			get {
				var cell = _range.GetCell(_range.Row1, _range.Column1);
				return _length > 0 && cell != null && cell.CellType == CellType.String
					? FontAt(cell, cell.RichStringCellValue, _start - 1)
					: _range.Style.GetFont(Book);
			}
		}

		/// <summary>
		/// Сменить шрифт ячеек или части текста в каждой текстовой ячейке.
		/// </summary>
		void Change(string change, Func<IFont, IFont> derive) {
			if (_length == 0) {
				_range.Restyle("font:" + change, style => style.SetFont(derive(style.GetFont(Book))));
				return;
			}
			foreach (var cell in _range.Each(false).Where(cell => cell.CellType == CellType.String).ToList()) {
				var text = cell.RichStringCellValue;
				int from = Math.Min(_start - 1, text.Length), to = Math.Min(from + _length, text.Length);
				if (from < to) {
					text.ApplyFont(from, to, derive(FontAt(cell, text, from)));
					cell.SetCellValue(text);
				}
			}
			_range.Worksheet.Workbook.Touch();
		}

		IFont FontAt(ICell cell, IRichTextString text, int index) {
			IFont font = null;
			var hssfText = text as HSSFRichTextString;
			if (hssfText != null) {
				short fontIndex = index < text.Length ? hssfText.GetFontAtIndex(index) : HSSFRichTextString.NO_FONT;
				font = fontIndex == HSSFRichTextString.NO_FONT ? null : Book.GetFontAt(fontIndex);
			}
			var xssfText = text as XSSFRichTextString;
			if (xssfText != null && index < text.Length) {
				font = xssfText.GetFontAtIndex(index);
			}
			return font ?? cell.CellStyle.GetFont(Book);
		}
	}

	/// <summary>
	/// Значения, формулы и цвета ячеек.
	/// </summary>
	static class Cells {
		/// <summary>
		/// Ссылка A1 вне кавычек: $A$1, B12, AA3.
		/// </summary>
		static readonly Regex A1Reference = new Regex(
			"\"[^\"]*\"|(?<![\\w$.])(\\$?)([A-Za-z]{1,3})(\\$?)([0-9]+)(?![\\w(])");

		/// <summary>
		/// Ссылка R1C1 вне кавычек: R1C1, R[-1]C, RC[2].
		/// </summary>
		static readonly Regex R1C1Reference = new Regex(
			"\"[^\"]*\"|(?<![\\w$.])[Rr](\\[-?[0-9]+\\]|[0-9]+)?[Cc](\\[-?[0-9]+\\]|[0-9]+)?(?![\\w(])");

		/// <summary>
		/// Константа Excel для значения NPOI.
		/// </summary>
		internal static int Code<T>(Dictionary<int, T> constants, T value) {
			return constants.First(pair => pair.Value.Equals(value)).Key;
		}

		/// <summary>
		/// Значение NPOI для константы Excel; чужая константа - ошибка, как в Excel.
		/// </summary>
		internal static T FromCode<T>(Dictionary<int, T> constants, object code, string property) {
			T value;
			if (!constants.TryGetValue(Convert.ToInt32(code), out value)) {
				throw new ArgumentException("Неверное значение " + property + ": " + code);
			}
			return value;
		}

		internal static IFormulaEvaluator Evaluator(Workbook workbook) {
			return workbook.Book.GetCreationHelper().CreateFormulaEvaluator();
		}

		/// <summary>
		/// Записать значение в ячейку так, как его принимает Excel.
		/// </summary>
		internal static void SetValue(Workbook workbook, ICell cell, object value) {
			if (value == null || value is DBNull || value is Missing || "".Equals(value)) {
				cell.SetBlank();
				return;
			}
			string text = value as string;
			if (text != null) {
				double number;
				if (text.Length > 1 && text[0] == '=') {
					cell.SetCellFormula(text.Substring(1));
				} else if (cell.CellStyle.GetDataFormatString() != "@"
				           && TryNumber(text, workbook.Application.NumberFormat, out number)) {
					cell.SetCellValue(number);
				} else {
					cell.SetCellValue(text);
				}
				return;
			}
			if (value is bool) {
				cell.SetCellValue((bool)value);
			} else if (value is DateTime) {
				SetDate(workbook, cell, (DateTime)value);
			} else {
				var code = Type.GetTypeCode(value.GetType());
				if (code >= TypeCode.SByte && code <= TypeCode.Decimal) {
					cell.SetCellValue(Convert.ToDouble(value));
				} else {
					cell.SetCellValue(Convert.ToString(value));
				}
			}
		}

		/// <summary>
		/// Записать дату; ячейке общего формата дать формат даты (с временем, если оно есть).
		/// </summary>
		internal static void SetDate(Workbook workbook, ICell cell, DateTime value) {
			var style = cell.CellStyle;
			if (!DateUtil.IsADateFormat(style.DataFormat, style.GetDataFormatString())) {
				short format = (short)(value.TimeOfDay == TimeSpan.Zero ? 14 : 22);
				workbook.Restyle(cell, "date:" + format, newStyle => newStyle.DataFormat = format);
			}
			cell.SetCellValue(value);
		}

		/// <summary>
		/// Значение ячейки (формула - вычисленное): число, дата, строка, логическое, код ошибки или null.
		/// </summary>
		internal static object GetValue(Workbook workbook, ICell cell) {
			if (cell == null) {
				return null;
			}
			var type = cell.CellType;
			CellValue result = null;
			if (type == CellType.Formula) {
				result = Evaluator(workbook).Evaluate(cell);
				type = result.CellType;
			}
			switch (type) {
				case CellType.Numeric:
					double number = result != null ? result.NumberValue : cell.NumericCellValue;
					var style = cell.CellStyle;
					return DateUtil.IsValidExcelDate(number) && DateUtil.IsADateFormat(style.DataFormat, style.GetDataFormatString())
						? (object)DateUtil.GetJavaDate(number, workbook.Book.IsDate1904())
						: number;
				case CellType.String:
					return result != null ? result.StringValue : cell.StringCellValue;
				case CellType.Boolean:
					return result != null ? result.BooleanValue : cell.BooleanCellValue;
				case CellType.Error:
					// Ошибка - как CVErr Excel: 0x800A0000 + 2000 + код (#DIV/0! = 2007).
					return unchecked((int)0x800A0000) + 2000 + (result != null ? (int)result.ErrorValue : cell.ErrorCellValue);
				default:
					return null;
			}
		}

		/// <summary>
		/// Значение ячейки без формулы так, как его показывает свойство Formula.
		/// </summary>
		internal static string Constant(Workbook workbook, ICell cell) {
			var value = GetValue(workbook, cell);
			if (value is bool) {
				return (bool)value ? "TRUE" : "FALSE";
			}
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Прочитать число из текста (как при вводе в ячейку).
		/// </summary>
		internal static bool TryNumber(string text, NumberFormatInfo numberFormat, out double number) {
			return double.TryParse(text.Trim(), NumberStyles.Float | NumberStyles.AllowThousands, numberFormat, out number)
			       && !double.IsNaN(number) && !double.IsInfinity(number);
		}

		/// <summary>
		/// Формулу A1 в R1C1 относительно ячейки (row, column).
		/// </summary>
		internal static string ToR1C1(string formula, int row, int column) {
			return A1Reference.Replace(formula, match => {
				if (!match.Groups[2].Success) {
					return match.Value;
				}
				int referenceColumn = CellReference.ConvertColStringToIndex(match.Groups[2].Value.ToUpperInvariant()) + 1;
				int referenceRow = int.Parse(match.Groups[4].Value);
				return "R" + R1C1Part(match.Groups[3].Value == "$", referenceRow, row)
				       + "C" + R1C1Part(match.Groups[1].Value == "$", referenceColumn, column);
			});
		}

		static string R1C1Part(bool absolute, int value, int origin) {
			return absolute ? value.ToString() : value == origin ? "" : "[" + (value - origin) + "]";
		}

		/// <summary>
		/// Формулу R1C1 в A1 относительно ячейки (row, column).
		/// </summary>
		internal static string FromR1C1(string formula, int row, int column) {
			return R1C1Reference.Replace(formula, match => {
				if (match.Value.StartsWith("\"")) {
					return match.Value;
				}
				bool rowAbsolute, columnAbsolute;
				int referenceRow = A1Part(match.Groups[1], row, out rowAbsolute);
				int referenceColumn = A1Part(match.Groups[2], column, out columnAbsolute);
				return (columnAbsolute ? "$" : "") + CellReference.ConvertNumToColString(referenceColumn - 1)
				       + (rowAbsolute ? "$" : "") + referenceRow;
			});
		}

		static int A1Part(Group group, int origin, out bool absolute) {
			absolute = group.Success && !group.Value.StartsWith("[");
			if (!group.Success) {
				return origin;
			}
			return absolute ? int.Parse(group.Value) : origin + int.Parse(group.Value.Trim('[', ']'));
		}

		/// <summary>
		/// Цвет заливки стиля (красный, зелёный, синий) или null без заливки.
		/// </summary>
		internal static byte[] GetFill(IWorkbook book, ICellStyle style) {
			if (style.FillPattern == FillPattern.NoFill) {
				return null;
			}
			var hssfBook = book as HSSFWorkbook;
			if (hssfBook != null) {
				var color = hssfBook.GetCustomPalette().GetColor(style.FillForegroundColor);
				return color == null ? null : color.GetTriplet();
			}
			var xssfColor = style.FillForegroundColorColor as XSSFColor;
			return xssfColor == null ? null : xssfColor.RGB;
		}

		/// <summary>
		/// Сплошная заливка цветом (в xls - ближайший цвет палитры).
		/// </summary>
		internal static void SetFill(IWorkbook book, ICellStyle style, byte[] rgb) {
			style.FillPattern = FillPattern.SolidForeground;
			var hssfBook = book as HSSFWorkbook;
			if (hssfBook != null) {
				style.FillForegroundColor = hssfBook.GetCustomPalette().FindSimilarColor(rgb[0], rgb[1], rgb[2]).Indexed;
			} else {
				((XSSFCellStyle)style).SetFillForegroundColor(new XSSFColor(rgb));
			}
		}
	}
}
