// Заменитель Microsoft Excel (COM-сервер "Excel.Application"): книга и её листы.
using System;
using System.Collections.Generic;
using System.IO;
using NPOI.SS.UserModel;

namespace Excel {
	/// <summary>
	/// Книга Excel.
	/// </summary>
	public class Workbook {
		internal readonly Application Application;

		/// <summary>
		/// Содержимое книги (NPOI: HSSF для xls, XSSF для xlsx и текста).
		/// </summary>
		internal IWorkbook Book;

		/// <summary>
		/// Формат файла книги (константа XlFileFormat).
		/// </summary>
		internal int FileFormat;

		/// <summary>
		/// Полное имя файла книги.
		/// </summary>
		string _fullName;

		/// <summary>
		/// Стили, полученные изменением стиля: ключ "индекс исходного стиля|изменение".
		/// </summary>
		readonly Dictionary<string, ICellStyle> _styles = new Dictionary<string, ICellStyle>();

		internal Workbook(Application application, IWorkbook book, int fileFormat, string fullName) {
			Application = application;
			Book = book;
			FileFormat = fileFormat;
			_fullName = fullName;
		}

		/// <summary>
		/// Книга сохранена (сбрасывается любым изменением).
		/// </summary>
		public bool Saved { get; set; }

		/// <summary>
		/// Проверка совместимости при сохранении (заменитель не показывает диалогов).
		/// </summary>
		public bool CheckCompatibility { get; set; }

		/// <summary>
		/// Листы книги.
		/// </summary>
		public Sheets Worksheets {
			get { return new Sheets(this); }
		}

		/// <summary>
		/// Сохранить в файл книги в её формате.
		/// </summary>
		public void SaveAs() {
			SaveAs(Path.HasExtension(_fullName) ? _fullName : _fullName + FileFormats.Extension(FileFormat), FileFormat);
		}

		/// <summary>
		/// Сохранить под именем и в формате (аргументы - как у Excel Workbook.SaveAs).
		/// </summary>
		public void SaveAs(string fileName, object fileFormat = null, object password = null,
		                   object writeResPassword = null, object readOnlyRecommended = null, object createBackup = null,
		                   object accessMode = null, object conflictResolution = null, object addToMru = null,
		                   object textCodepage = null, object textVisualLayout = null, object local = null) {
			int format = fileFormat == null ? FileFormat : FileFormats.Check(Convert.ToInt32(fileFormat));
			string path = Path.GetFullPath(fileName);
			if (!FileFormats.IsText(format) && FileFormats.IsBinary8(format) != FileFormats.IsBinary8(FileFormat)) {
				// Смена xls <-> xlsx: книга переходит в новый формат.
				Book = FileFormats.Convert(Book, FileFormats.Create(format));
				_styles.Clear();
			}
			Write(path, format, local != null && Convert.ToBoolean(local));
			_fullName = path;
			FileFormat = format;
			Saved = true;
		}

		/// <summary>
		/// Сохранить копию книги в её формате; имя книги не меняется.
		/// </summary>
		public void SaveCopyAs(string fileName) {
			Write(Path.GetFullPath(fileName), FileFormat, false);
		}

		/// <summary>
		/// Закрыть книгу без сохранения.
		/// </summary>
		public void Close() {
			Application.Workbooks.Remove(this);
			Book.Close();
		}

		/// <summary>
		/// Записать файл: книгу NPOI или активный лист текстом.
		/// </summary>
		void Write(string path, int format, bool local) {
			if (FileFormats.IsText(format)) {
				TextData.Write(this, path, format == FileFormats.Csv, local);
				return;
			}
			var book = FileFormats.IsBinary8(format) == FileFormats.IsBinary8(FileFormat)
				? Book
				: FileFormats.Convert(Book, FileFormats.Create(format));
			FileFormats.Write(book, path);
		}

		/// <summary>
		/// Отметить изменение книги.
		/// </summary>
		internal void Touch() {
			Saved = false;
		}

		/// <summary>
		/// Сменить стиль ячейки: один новый стиль на каждую пару (исходный стиль, изменение).
		/// </summary>
		internal void Restyle(ICell cell, string change, Action<ICellStyle> apply) {
			var style = cell.CellStyle;
			string key = style.Index + "|" + change;
			ICellStyle result;
			if (!_styles.TryGetValue(key, out result)) {
				result = Book.CreateCellStyle();
				result.CloneStyleFrom(style);
				apply(result);
				_styles.Add(key, result);
			}
			cell.CellStyle = result;
		}

		/// <summary>
		/// Шрифт книги с заданными свойствами (существующий или новый).
		/// </summary>
		internal IFont GetFont(IFont source, string name = null, double? size = null, bool? bold = null,
		                       bool? italic = null, short? color = null) {
			name = name ?? source.FontName;
			double height = size.HasValue ? size.Value * 20 : source.FontHeight;
			bool isBold = bold ?? source.IsBold;
			bool isItalic = italic ?? source.IsItalic;
			short fontColor = color ?? source.Color;
			var font = Book.FindFont(isBold, fontColor, (short)height, name, isItalic, source.IsStrikeout,
				source.TypeOffset, source.Underline);
			if (font == null) {
				font = Book.CreateFont();
				font.FontName = name;
				font.FontHeight = height;
				font.IsBold = isBold;
				font.IsItalic = isItalic;
				font.Color = fontColor;
				font.IsStrikeout = source.IsStrikeout;
				font.TypeOffset = source.TypeOffset;
				font.Underline = source.Underline;
			}
			return font;
		}

		/// <summary>
		/// Имя для нового листа: "ЛистN", не занятое в книге.
		/// </summary>
		internal string NewSheetName() {
			for (int i = Book.NumberOfSheets + 1; ; i++) {
				string name = "Лист" + i;
				if (Book.GetSheet(name) == null) {
					return name;
				}
			}
		}
	}

	/// <summary>
	/// Листы книги.
	/// </summary>
	public class Sheets {
		readonly Workbook _workbook;

		internal Sheets(Workbook workbook) {
			_workbook = workbook;
		}

		/// <summary>
		/// Количество листов.
		/// </summary>
		public int Count {
			get { return _workbook.Book.NumberOfSheets; }
		}

		/// <summary>
		/// Лист по номеру (с 1).
		/// </summary>
		public Worksheet this[int index] {
			get { return new Worksheet(_workbook, _workbook.Book.GetSheetAt(index - 1)); }
		}

		/// <summary>
		/// Новый лист перед активным; он становится активным.
		/// </summary>
		public Worksheet Add() {
			var book = _workbook.Book;
			int position = book.NumberOfSheets == 0 ? 0 : book.ActiveSheetIndex;
			var sheet = book.CreateSheet(_workbook.NewSheetName());
			book.SetSheetOrder(sheet.SheetName, position);
			for (int i = 0; i < book.NumberOfSheets; i++) {
				book.GetSheetAt(i).IsSelected = i == position;
			}
			book.SetActiveSheet(position);
			_workbook.Touch();
			return new Worksheet(_workbook, sheet);
		}
	}
}
