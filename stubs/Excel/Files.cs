// Заменитель Microsoft Excel (COM-сервер "Excel.Application"): форматы файлов книг и текст с разделителями.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace Excel {
	/// <summary>
	/// Форматы файлов (константы XlFileFormat) и книги NPOI для них.
	/// </summary>
	static class FileFormats {
		internal const int Excel8 = 56, Template8 = 17, WorkbookNormal = -4143;
		internal const int OpenXmlWorkbook = 51, OpenXmlWorkbookMacroEnabled = 52;
		internal const int OpenXmlTemplateMacroEnabled = 53, OpenXmlTemplate = 54;
		internal const int Csv = 6, Text = -4158;

		/// <summary>
		/// Кодировка текстовых файлов: ANSI-кодировка региональных настроек (для русских - 1251).
		/// </summary>
		internal static Encoding AnsiEncoding {
			get { return Encoding.GetEncoding(Application.Regional.TextInfo.ANSICodePage); }
		}

		internal static int Check(int format) {
			if (Extension(format) == null) {
				// Any format that Extension does not list is rejected here, so a save format that
				// Excel accepts, such as xlExcel12 (50, xlsb), throws in this stub.
				throw new ArgumentException("Формат файла не поддерживается заменителем Excel: " + format);
			}
			return format;
		}

		internal static bool IsText(int format) {
			return format == Csv || format == Text;
		}

		/// <summary>
		/// Двоичный формат Excel 97-2003 (xls, xlt).
		/// </summary>
		internal static bool IsBinary8(int format) {
			return format == Excel8 || format == Template8 || format == WorkbookNormal;
		}

		internal static string Extension(int format) {
			switch (format) {
				case Excel8:
				case WorkbookNormal: return ".xls";
				case Template8: return ".xlt";
				case OpenXmlWorkbook: return ".xlsx";
				case OpenXmlWorkbookMacroEnabled: return ".xlsm";
				case OpenXmlTemplateMacroEnabled: return ".xltm";
				case OpenXmlTemplate: return ".xltx";
				case Csv: return ".csv";
				case Text: return ".txt";
				default: return null;
			}
		}

		/// <summary>
		/// Пустая книга для формата: xls - HSSF, остальное (и текст) - XSSF.
		/// </summary>
		internal static IWorkbook Create(int format) {
			if (IsBinary8(format)) {
				return new HSSFWorkbook();
			}
			return new XSSFWorkbook(format == OpenXmlWorkbookMacroEnabled || format == OpenXmlTemplateMacroEnabled
				? XSSFWorkbookType.XLSM
				: XSSFWorkbookType.XLSX);
		}

		/// <summary>
		/// Прочитать книгу xls или xlsx (файл не остаётся открытым).
		/// </summary>
		internal static IWorkbook Read(string path) {
			return WorkbookFactory.Create(new MemoryStream(File.ReadAllBytes(path)));
		}

		/// <summary>
		/// Формат прочитанной книги по её содержимому и расширению файла.
		/// </summary>
		internal static int Of(IWorkbook book, string extension) {
			if (book is HSSFWorkbook) {
				return extension == ".xlt" ? Template8 : Excel8;
			}
			switch (extension) {
				case ".xlsm": return OpenXmlWorkbookMacroEnabled;
				case ".xltm": return OpenXmlTemplateMacroEnabled;
				case ".xltx": return OpenXmlTemplate;
				default: return OpenXmlWorkbook;
			}
		}

		/// <summary>
		/// Записать книгу; значения формул вычисляются, Excel пересчитает их при открытии.
		/// </summary>
		internal static void Write(IWorkbook book, string path) {
			try {
				book.GetCreationHelper().CreateFormulaEvaluator().EvaluateAll();
			} catch (NotImplementedException) {
				// Функции, которых NPOI не знает, вычислит Excel.
			}
			for (int i = 0; i < book.NumberOfSheets; i++) {
				book.GetSheetAt(i).ForceFormulaRecalculation = true;
			}
			using (var stream = new FileStream(path, FileMode.Create, FileAccess.Write)) {
				book.Write(stream, false);
			}
		}

		/// <summary>
		/// Перенести книгу в книгу другого формата: листы, значения, формулы, стили, ширины, высоты,
		/// объединения и параметры страницы (шрифты частей текста ячейки не переносятся).
		/// </summary>
		internal static IWorkbook Convert(IWorkbook source, IWorkbook target) {
			var styles = new Dictionary<short, ICellStyle>();
			for (int i = 0; i < source.NumberOfSheets; i++) {
				var from = source.GetSheetAt(i);
				var to = target.CreateSheet(from.SheetName);
				int lastColumn = 0;
				foreach (IRow row in from) {
					var newRow = to.CreateRow(row.RowNum);
					newRow.Height = row.Height;
					foreach (var cell in row) {
						var newCell = newRow.CreateCell(cell.ColumnIndex);
						newCell.CellStyle = CopyStyle(source, cell.CellStyle, target, styles);
						switch (cell.CellType) {
							case CellType.Formula: newCell.SetCellFormula(cell.CellFormula); break;
							case CellType.Numeric: newCell.SetCellValue(cell.NumericCellValue); break;
							case CellType.String: newCell.SetCellValue(cell.StringCellValue); break;
							case CellType.Boolean: newCell.SetCellValue(cell.BooleanCellValue); break;
							case CellType.Error: newCell.SetCellErrorValue(cell.ErrorCellValue); break;
						}
					}
					lastColumn = Math.Max(lastColumn, row.LastCellNum);
				}
				for (int column = 0; column < lastColumn; column++) {
					to.SetColumnWidth(column, from.GetColumnWidth(column));
				}
				foreach (var region in from.MergedRegions) {
					to.AddMergedRegion(region);
				}
				to.PrintSetup.Landscape = from.PrintSetup.Landscape;
				to.PrintSetup.PaperSize = from.PrintSetup.PaperSize;
				to.PrintSetup.Scale = from.PrintSetup.Scale;
				foreach (MarginType margin in new[] { MarginType.LeftMargin, MarginType.RightMargin, MarginType.TopMargin, MarginType.BottomMargin }) {
					to.SetMargin(margin, from.GetMargin(margin));
				}
			}
			if (target.NumberOfSheets > 0) {
				target.SetActiveSheet(source.ActiveSheetIndex);
			}
			return target;
		}

		static ICellStyle CopyStyle(IWorkbook source, ICellStyle style, IWorkbook target, Dictionary<short, ICellStyle> styles) {
			ICellStyle result;
			if (styles.TryGetValue(style.Index, out result)) {
				return result;
			}
			result = target.CreateCellStyle();
			result.Alignment = style.Alignment;
			result.VerticalAlignment = style.VerticalAlignment;
			result.WrapText = style.WrapText;
			result.BorderTop = style.BorderTop;
			result.BorderBottom = style.BorderBottom;
			result.BorderLeft = style.BorderLeft;
			result.BorderRight = style.BorderRight;
			result.DataFormat = target.CreateDataFormat().GetFormat(style.GetDataFormatString());
			var fill = Cells.GetFill(source, style);
			if (fill != null) {
				Cells.SetFill(target, result, fill);
			}
			var font = style.GetFont(source);
			var newFont = target.CreateFont();
			newFont.FontName = font.FontName;
			newFont.FontHeight = font.FontHeight;
			newFont.IsBold = font.IsBold;
			newFont.IsItalic = font.IsItalic;
			newFont.IsStrikeout = font.IsStrikeout;
			newFont.Underline = font.Underline;
			newFont.TypeOffset = font.TypeOffset;
			newFont.Color = font.Color;
			result.SetFont(newFont);
			styles.Add(style.Index, result);
			return result;
		}
	}

	/// <summary>
	/// Текст с разделителями: чтение полей в ячейки и запись активного листа.
	/// </summary>
	class TextData {
		readonly Workbook _workbook;
		readonly NumberFormatInfo _numberFormat;

		internal TextData(Workbook workbook, NumberFormatInfo numberFormat) {
			_workbook = workbook;
			_numberFormat = numberFormat;
		}

		/// <summary>
		/// Записи файла начиная со строки startRow (с 1): поля с учётом кавычек (в кавычках - и переводы строк).
		/// </summary>
		internal static IEnumerable<List<string>> ReadRecords(string text, char quote, string delimiters,
		                                                      bool consecutiveDelimiter, int startRow) {
			int position = 0, record = 0;
			while (position < text.Length) {
				var fields = new List<string>();
				var field = new StringBuilder();
				bool quoted = false, lastWasDelimiter = false;
				for (; position < text.Length; position++) {
					char c = text[position];
					if (quoted) {
						if (c == quote && position + 1 < text.Length && text[position + 1] == quote) {
							field.Append(c);
							position++;
						} else if (c == quote) {
							quoted = false;
						} else {
							field.Append(c);
						}
					} else if (c == quote && quote != '\0' && field.Length == 0) {
						quoted = true;
						lastWasDelimiter = false;
					} else if (delimiters.IndexOf(c) >= 0) {
						if (!(consecutiveDelimiter && lastWasDelimiter)) {
							fields.Add(field.ToString());
							field.Clear();
						}
						lastWasDelimiter = true;
					} else if (c == '\r' || c == '\n') {
						if (c == '\r' && position + 1 < text.Length && text[position + 1] == '\n') {
							position++;
						}
						position++;
						break;
					} else {
						field.Append(c);
						lastWasDelimiter = false;
					}
				}
				fields.Add(field.ToString());
				if (++record >= startRow) {
					yield return fields;
				}
			}
		}

		/// <summary>
		/// Записать поле в ячейку по типу столбца: общий (1) - число или текст, текст (2), даты MDY=3, DMY=4,
		/// YMD=5, MYD=6, DYM=7, YDM=8.
		/// </summary>
		internal void SetField(ICell cell, string field, int columnType) {
			if (field.Length == 0) {
				return;
			}
			if (columnType == 2) {
				short format = _workbook.Book.CreateDataFormat().GetFormat("@");
				_workbook.Restyle(cell, "format:@", style => style.DataFormat = format);
				cell.SetCellValue(field);
				return;
			}
			DateTime date;
			// Column type 10 (xlEMDFormat) gets no date parsing here and falls through to the
			// number-or-text rule, whereas Excel reads such a column as an EMD date.
			if (columnType >= 3 && columnType <= 8 && TryDate(field, "MDY DMY YMD MYD DYM YDM".Split(' ')[columnType - 3], out date)) {
				Cells.SetDate(_workbook, cell, date);
				return;
			}
			// A general column only ever gets a plain number here: a field such as "5%" or
			// "01.02.2020" fails TryNumber and stays a string in this stub, while Excel's general
			// import turns such text into a percentage or a date value.
			double number;
			if (Cells.TryNumber(field, _numberFormat, out number)) {
				cell.SetCellValue(number);
			} else {
				cell.SetCellValue(field);
			}
		}

		/// <summary>
		/// Дата из трёх чисел в порядке order ("DMY" и т.п.); год из двух цифр - 1930-2029.
		/// </summary>
		static bool TryDate(string text, string order, out DateTime date) {
			date = DateTime.MinValue;
			var parts = text.Split(new[] { '.', '/', '-', ' ' }, StringSplitOptions.RemoveEmptyEntries);
			int day = 0, month = 0, year = 0;
			if (parts.Length != 3) {
				return false;
			}
			for (int i = 0; i < 3; i++) {
				int value;
				if (!int.TryParse(parts[i], out value)) {
					return false;
				}
				switch (order[i]) {
					case 'D': day = value; break;
					case 'M': month = value; break;
					default: year = value < 100 ? (value < 30 ? 2000 + value : 1900 + value) : value; break;
				}
			}
			if (month < 1 || month > 12 || day < 1 || year < 1 || year > 9999 || day > DateTime.DaysInMonth(year, month)) {
				return false;
			}
			date = new DateTime(year, month, day);
			return true;
		}

		/// <summary>
		/// Записать активный лист текстом: csv - через запятую (local - через разделитель списков языка),
		/// txt - через табуляцию; значения - как показаны по формату ячеек.
		/// </summary>
		internal static void Write(Workbook workbook, string path, bool csv, bool local) {
			var book = workbook.Book;
			var sheet = book.GetSheetAt(book.ActiveSheetIndex);
			var culture = local ? Application.Regional : CultureInfo.GetCultureInfo("en-US");
			string separator = csv ? (local ? culture.TextInfo.ListSeparator : ",") : "\t";
			var formatter = new DataFormatter(culture);
			var evaluator = book.GetCreationHelper().CreateFormulaEvaluator();
			var used = new Worksheet(workbook, sheet).UsedRange;
			using (var writer = new StreamWriter(path, false, FileFormats.AnsiEncoding)) {
				writer.NewLine = "\r\n";
				for (int rowNumber = 1; rowNumber <= used.Row2; rowNumber++) {
					var row = sheet.GetRow(rowNumber - 1);
					var line = new StringBuilder();
					for (int column = 1; column <= used.Column2; column++) {
						if (column > 1) {
							line.Append(separator);
						}
						var cell = row == null ? null : row.GetCell(column - 1);
						string text = cell == null ? "" : formatter.FormatCellValue(cell, evaluator);
						if (text.Contains(separator) || text.Contains("\"") || text.Contains("\n") || text.Contains("\r")) {
							text = "\"" + text.Replace("\"", "\"\"") + "\"";
						}
						line.Append(text);
					}
					writer.WriteLine(line);
				}
			}
		}
	}
}
