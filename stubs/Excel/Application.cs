// Заменитель Microsoft Excel (COM-сервер "Excel.Application") для машин без Office.
// Управляемый класс с тем же ProgId: Microsoft.VisualBasic.Interaction.CreateObject("Excel.Application")
// под Mono находит его в папке программы. Члены - те, что GaldaTix.Utils.Excel вызывает по имени
// (InvokeMember); книги xls/xlsx читает и пишет NPOI, текстовые файлы (csv, txt) - сам заменитель.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Excel {
	/// <summary>
	/// Приложение Excel.
	/// </summary>
	[ComVisible(true)]
	[ProgId("Excel.Application")]
	public class Application {
		/// <summary>
		/// Открытые книги.
		/// </summary>
		readonly Workbooks _workbooks;

		/// <summary>
		/// Формат сохранения новых книг.
		/// </summary>
		int _defaultSaveFormat = FileFormats.OpenXmlWorkbook;

		/// <summary>
		/// Конструктор.
		/// </summary>
		public Application() {
			_workbooks = new Workbooks(this);
			var numberFormat = Regional.NumberFormat;
			DecimalSeparator = numberFormat.NumberDecimalSeparator;
			ThousandsSeparator = numberFormat.NumberGroupSeparator;
			UseSystemSeparators = true;
			DisplayAlerts = true;
			ScreenUpdating = true;
			EnableEvents = true;
		}

		/// <summary>
		/// Книги.
		/// </summary>
		public Workbooks Workbooks {
			get { return _workbooks; }
		}

		/// <summary>
		/// Отображать на экране (окна у заменителя нет).
		/// </summary>
		public bool Visible { get; set; }

		/// <summary>
		/// Системные сообщения (заменитель ни о чём не спрашивает).
		/// </summary>
		public bool DisplayAlerts { get; set; }

		/// <summary>
		/// Обновление экрана.
		/// </summary>
		public bool ScreenUpdating { get; set; }

		/// <summary>
		/// События.
		/// </summary>
		public bool EnableEvents { get; set; }

		/// <summary>
		/// Разделитель десятичных (действует при UseSystemSeparators = false).
		/// </summary>
		public string DecimalSeparator { get; set; }

		/// <summary>
		/// Разделитель групп разрядов (действует при UseSystemSeparators = false).
		/// </summary>
		public string ThousandsSeparator { get; set; }

		/// <summary>
		/// Использовать системные разделители.
		/// </summary>
		public bool UseSystemSeparators { get; set; }

		/// <summary>
		/// Формат сохранения новых книг (константа XlFileFormat).
		/// </summary>
		public object DefaultSaveFormat {
			get { return _defaultSaveFormat; }
			set { _defaultSaveFormat = FileFormats.Check(Convert.ToInt32(value)); }
		}

		/// <summary>
		/// Закрыть приложение: все книги закрываются без сохранения.
		/// </summary>
		public void Quit() {
			_workbooks.Close();
		}

		/// <summary>
		/// Региональные настройки, под которыми работает Excel: язык процесса, а где он не задан (инвариантный, как
		/// под Mono без LANG) - русские, как на машинах магазинов.
		/// </summary>
		internal static CultureInfo Regional {
			get {
				var culture = CultureInfo.CurrentCulture;
				return culture.Equals(CultureInfo.InvariantCulture) ? CultureInfo.GetCultureInfo("ru-RU") : culture;
			}
		}

		/// <summary>
		/// Числовой формат, которым приложение читает числа из текста.
		/// </summary>
		internal NumberFormatInfo NumberFormat {
			get {
				var numberFormat = (NumberFormatInfo)Regional.NumberFormat.Clone();
				if (!UseSystemSeparators) {
					numberFormat.NumberDecimalSeparator = DecimalSeparator;
					numberFormat.NumberGroupSeparator = ThousandsSeparator;
				}
				return numberFormat;
			}
		}
	}

	/// <summary>
	/// Книги приложения.
	/// </summary>
	public class Workbooks {
		readonly Application _application;
		readonly List<Workbook> _items = new List<Workbook>();

		/// <summary>
		/// Счётчик новых книг (для имён "Книга1", "Книга2"...).
		/// </summary>
		int _created;

		internal Workbooks(Application application) {
			_application = application;
		}

		/// <summary>
		/// Количество открытых книг.
		/// </summary>
		public int Count {
			get { return _items.Count; }
		}

		/// <summary>
		/// Книга по номеру (с 1).
		/// </summary>
		public Workbook this[int index] {
			get { return _items[index - 1]; }
		}

		/// <summary>
		/// Новая книга с одним листом в формате DefaultSaveFormat.
		/// </summary>
		public Workbook Add() {
			int format = (int)_application.DefaultSaveFormat;
			var workbook = new Workbook(_application, FileFormats.Create(format), format,
				Path.Combine(Environment.CurrentDirectory, "Книга" + ++_created));
			workbook.Book.CreateSheet("Лист1");
			_items.Add(workbook);
			return workbook;
		}

		/// <summary>
		/// Открыть книгу xls/xlsx; файлы csv и txt открываются как текст с разделителями (запятая, табуляция).
		/// </summary>
		public Workbook Open(string fileName) {
			string path = Path.GetFullPath(fileName);
			string extension = Path.GetExtension(path).ToLowerInvariant();
			if (extension == ".csv" || extension == ".txt") {
				return OpenDelimited(path, FileFormats.AnsiEncoding, 1, '"', extension == ".csv" ? "," : "\t", false,
					null, NumberFormatInfo.InvariantInfo);
			}
			var book = FileFormats.Read(path);
			var workbook = new Workbook(_application, book, FileFormats.Of(book, extension), path);
			_items.Add(workbook);
			return workbook;
		}

		/// <summary>
		/// Открыть текстовый файл с разделителями (аргументы - как у Excel Workbooks.OpenText).
		/// </summary>
		public void OpenText(string fileName, object origin = null, object startRow = null, object dataType = null,
		                     object textQualifier = null, object consecutiveDelimiter = null, object tab = null,
		                     object semicolon = null, object comma = null, object space = null, object other = null,
		                     object otherChar = null, object fieldInfo = null, object textVisualLayout = null,
		                     object decimalSeparator = null, object thousandsSeparator = null,
		                     object trailingMinusNumbers = null, object local = null) {
			// Кодировка: номер кодовой страницы или xlMacintosh=1, xlWindows=2, xlMSDOS=3.
			Encoding encoding = FileFormats.AnsiEncoding;
			int codePage = origin == null ? 2 : Convert.ToInt32(origin);
			if (codePage == 1) {
				encoding = Encoding.GetEncoding(10000);
			} else if (codePage == 3) {
				encoding = Encoding.GetEncoding(Application.Regional.TextInfo.OEMCodePage);
			} else if (codePage > 3) {
				encoding = Encoding.GetEncoding(codePage);
			}

			// Символ кавычек: xlTextQualifierDoubleQuote=1, xlTextQualifierSingleQuote=2, xlTextQualifierNone=-4142.
			int qualifier = textQualifier == null ? 1 : Convert.ToInt32(textQualifier);
			char quote = qualifier == 1 ? '"' : qualifier == 2 ? '\'' : '\0';

			var delimiters = new StringBuilder();
			if (IsTrue(tab)) delimiters.Append('\t');
			if (IsTrue(semicolon)) delimiters.Append(';');
			if (IsTrue(comma)) delimiters.Append(',');
			if (IsTrue(space)) delimiters.Append(' ');
			if (IsTrue(other) && otherChar != null) delimiters.Append(Convert.ToString(otherChar));

			// Local=true - региональные разделители, иначе английские; явные DecimalSeparator/ThousandsSeparator важнее.
			var numberFormat = IsTrue(local)
				? _application.NumberFormat
				: (NumberFormatInfo)NumberFormatInfo.InvariantInfo.Clone();
			if (decimalSeparator != null) {
				numberFormat.NumberDecimalSeparator = Convert.ToString(decimalSeparator);
			}
			if (thousandsSeparator != null) {
				numberFormat.NumberGroupSeparator = Convert.ToString(thousandsSeparator);
			}

			OpenDelimited(Path.GetFullPath(fileName), encoding, startRow == null ? 1 : Convert.ToInt32(startRow), quote,
				delimiters.ToString(), IsTrue(consecutiveDelimiter), fieldInfo as int[,], numberFormat);
		}

		/// <summary>
		/// Закрыть все книги без сохранения.
		/// </summary>
		public void Close() {
			foreach (var workbook in _items.ToArray()) {
				workbook.Close();
			}
		}

		internal void Remove(Workbook workbook) {
			_items.Remove(workbook);
		}

		/// <summary>
		/// Прочитать текстовый файл в новую книгу (лист с именем файла).
		/// </summary>
		Workbook OpenDelimited(string path, Encoding encoding, int startRow, char quote, string delimiters,
		                       bool consecutiveDelimiter, int[,] fieldInfo, NumberFormatInfo numberFormat) {
			int format = Path.GetExtension(path).ToLowerInvariant() == ".csv" ? FileFormats.Csv : FileFormats.Text;
			var workbook = new Workbook(_application, FileFormats.Create(format), format, path);
			string sheetName = Path.GetFileNameWithoutExtension(path);
			var sheet = workbook.Book.CreateSheet(sheetName.Length > 31 ? sheetName.Substring(0, 31) : sheetName);
			var text = new TextData(workbook, numberFormat);

			// Тип данных столбцов: пары (номер столбца, xlGeneralFormat=1, xlTextFormat=2, даты 3-8 и 10, xlSkipColumn=9).
			var columnTypes = new Dictionary<int, int>();
			if (fieldInfo != null) {
				for (int i = 0; i < fieldInfo.GetLength(0); i++) {
					columnTypes[fieldInfo[i, 0]] = fieldInfo[i, 1];
				}
			}

			int rowIndex = 0;
			foreach (var fields in TextData.ReadRecords(File.ReadAllText(path, encoding), quote, delimiters,
				consecutiveDelimiter, startRow)) {
				var row = sheet.CreateRow(rowIndex++);
				int columnIndex = 0;
				for (int i = 0; i < fields.Count; i++) {
					int columnType;
					if (!columnTypes.TryGetValue(i + 1, out columnType)) {
						columnType = 1;
					}
					if (columnType == 9) {
						continue;
					}
					text.SetField(row.CreateCell(columnIndex++), fields[i], columnType);
				}
			}
			workbook.Saved = true;
			_items.Add(workbook);
			return workbook;
		}

		static bool IsTrue(object value) {
			return value != null && Convert.ToBoolean(value);
		}
	}
}
