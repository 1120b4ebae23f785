// Заменитель Microsoft Excel (COM-сервер "Excel.Application"): лист и параметры страницы.
using System;
using System.Runtime.CompilerServices;
using NPOI.SS.UserModel;

namespace Excel {
	// Свойства Excel с параметрами (Range, Cells, Rows) вызываются по имени как свойства с индексом.
	// В C# это индексаторы, а у индексаторов одного класса одно имя, поэтому каждый стоит в своём классе.

	/// <summary>
	/// Лист: свойство Range(адрес).
	/// </summary>
	public abstract class WorksheetRange {
		internal readonly Workbook Workbook;
		internal readonly ISheet Sheet;

		internal WorksheetRange(Workbook workbook, ISheet sheet) {
			Workbook = workbook;
			Sheet = sheet;
		}

		internal int MaxRows {
			get { return Workbook.Book.SpreadsheetVersion.MaxRows; }
		}

		internal int MaxColumns {
			get { return Workbook.Book.SpreadsheetVersion.MaxColumns; }
		}

		/// <summary>
		/// Диапазон по адресу: "A1", "$A$1", "A1:C5", "3:7" (строки), "B:D" (столбцы).
		/// </summary>
		[IndexerName("Range")]
		public Range this[string address] {
			get { return Excel.Range.Parse((Worksheet)this, address); }
		}
	}

	/// <summary>
	/// Лист: свойство Cells(строка, столбец) и все строки.
	/// </summary>
	public abstract class WorksheetCells : WorksheetRange {
		internal WorksheetCells(Workbook workbook, ISheet sheet) : base(workbook, sheet) {
		}

		/// <summary>
		/// Ячейка (номера с 1).
		/// </summary>
		[IndexerName("Cells")]
		public Range this[int row, int column] {
			get { return new Range((Worksheet)this, row, column, row, column, false); }
		}

		/// <summary>
		/// Все строки листа.
		/// </summary>
		public Range Rows {
			get { return new Range((Worksheet)this, 1, 1, MaxRows, MaxColumns, true); }
		}
	}

	/// <summary>
	/// Лист Excel.
	/// </summary>
	public class Worksheet : WorksheetCells {
		internal Worksheet(Workbook workbook, ISheet sheet) : base(workbook, sheet) {
		}

		/// <summary>
		/// Строки по номерам: "5" или "5:10".
		/// </summary>
		[IndexerName("Rows")]
		public new Range this[string rows] {
			get {
				var parts = rows.Split(':');
				int first = int.Parse(parts[0]);
				int last = int.Parse(parts[parts.Length - 1]);
				return new Range(this, Math.Min(first, last), 1, Math.Max(first, last), MaxColumns, true);
			}
		}

		/// <summary>
		/// Имя листа.
		/// </summary>
		public string Name {
			get { return Sheet.SheetName; }
			set {
				Workbook.Book.SetSheetName(Workbook.Book.GetSheetIndex(Sheet), value);
				Workbook.Touch();
			}
		}

		/// <summary>
		/// Используемый диапазон: от первой до последней занятой строки и столбца (пустой лист - A1).
		/// </summary>
		public Range UsedRange {
			get {
				int firstRow = int.MaxValue, firstColumn = int.MaxValue, lastRow = 0, lastColumn = 0;
				foreach (IRow row in Sheet) {
					if (row.LastCellNum <= 0) {
						continue;
					}
					firstRow = Math.Min(firstRow, row.RowNum + 1);
					lastRow = Math.Max(lastRow, row.RowNum + 1);
					firstColumn = Math.Min(firstColumn, row.FirstCellNum + 1);
					lastColumn = Math.Max(lastColumn, row.LastCellNum);
				}
				return lastRow == 0
					? new Range(this, 1, 1, 1, 1, false)
					: new Range(this, firstRow, firstColumn, lastRow, lastColumn, false);
			}
		}

		/// <summary>
		/// Параметры страницы.
		/// </summary>
		public PageSetup PageSetup {
			get { return new PageSetup(this); }
		}
	}

	/// <summary>
	/// Параметры страницы листа (поля - в пунктах).
	/// </summary>
	public class PageSetup {
		readonly Worksheet _worksheet;

		internal PageSetup(Worksheet worksheet) {
			_worksheet = worksheet;
		}

		/// <summary>
		/// Ориентация: xlPortrait=1, xlLandscape=2.
		/// </summary>
		public object Orientation {
			get { return _worksheet.Sheet.PrintSetup.Landscape ? 2 : 1; }
			set {
				_worksheet.Sheet.PrintSetup.Landscape = Convert.ToInt32(value) == 2;
				_worksheet.Workbook.Touch();
			}
		}

		/// <summary>
		/// Размер бумаги (константа XlPaperSize, она же код размера в файле).
		/// </summary>
		public object PaperSize {
			get { return (int)_worksheet.Sheet.PrintSetup.PaperSize; }
			set {
				_worksheet.Sheet.PrintSetup.PaperSize = Convert.ToInt16(value);
				_worksheet.Workbook.Touch();
			}
		}

		/// <summary>
		/// Масштаб печати в процентах.
		/// </summary>
		public object Zoom {
			get { return (int)_worksheet.Sheet.PrintSetup.Scale; }
			set {
				_worksheet.Sheet.FitToPage = false;
				_worksheet.Sheet.PrintSetup.Scale = Convert.ToInt16(value);
				_worksheet.Workbook.Touch();
			}
		}

		public double LeftMargin {
			get { return GetMargin(MarginType.LeftMargin); }
			set { SetMargin(MarginType.LeftMargin, value); }
		}

		public double RightMargin {
			get { return GetMargin(MarginType.RightMargin); }
			set { SetMargin(MarginType.RightMargin, value); }
		}

		public double TopMargin {
			get { return GetMargin(MarginType.TopMargin); }
			set { SetMargin(MarginType.TopMargin, value); }
		}

		public double BottomMargin {
			get { return GetMargin(MarginType.BottomMargin); }
			set { SetMargin(MarginType.BottomMargin, value); }
		}

		double GetMargin(MarginType margin) {
			return _worksheet.Sheet.GetMargin(margin) * 72;
		}

		void SetMargin(MarginType margin, double points) {
			_worksheet.Sheet.SetMargin(margin, points / 72);
			_worksheet.Workbook.Touch();
		}
	}
}
