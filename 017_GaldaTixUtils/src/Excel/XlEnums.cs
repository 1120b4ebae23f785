namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Формат файла книги (значения XlFileFormat Excel).
	/// </summary>
	public enum XlFileFormat {
		XlCSV = 6,
		XlTemplate8 = 17,
		XlOpenXMLWorkbook = 51,
		XlOpenXMLWorkbookMacroEnabled = 52,
		XlOpenXMLTemplateMacroEnabled = 53,
		XlOpenXMLTemplate = 54,
		XlExcel8 = 56,
		XlCurrentPlatformText = -4158
	}

	/// <summary>
	/// Горизонтальное выравнивание (значения XlHAlign Excel).
	/// </summary>
	public enum XlHorisontalAlignment {
		xlGeneral = 1,
		xlFill = 5,
		xlCenterAcrossSelection = 7,
		xlCenter = -4108,
		xlDistributed = -4117,
		xlJustify = -4130,
		xlLeft = -4131,
		xlRight = -4152
	}

	/// <summary>
	/// Вертикальное выравнивание (значения XlVAlign Excel).
	/// </summary>
	public enum XlVerticalAlignment {
		xlCenter = -4108,
		xlDistributed = -4117,
		xlJustify = -4130,
		xlTop = -4160,
		xlBottom = -4107,

		/// <summary>
		/// "Общего" вертикального выравнивания в Excel нет: по умолчанию Excel выравнивает по низу.
		/// </summary>
		xlGeneral = xlBottom
	}

	/// <summary>
	/// Вид ячеек для Range.SpecialCells (значения XlCellType Excel).
	/// </summary>
	public enum XlCellType {
		xlCellTypeConstants = 2,
		xlCellTypeBlanks = 4,
		xlCellTypeLastCell = 11,
		xlCellTypeVisible = 12,
		xlCellTypeFormulas = -4123,
		xlCellTypeComments = -4144
	}

	/// <summary>
	/// Ограничитель текста при чтении текстового файла (значения XlTextQualifier Excel).
	/// </summary>
	public enum XlTextQualifier {
		XlTextQualifierDoubleQuote = 1,
		XlTextQualifierSingleQuote = 2,
		XlTextQualifierNone = -4142
	}

	/// <summary>
	/// Разделитель данных текстового файла (только для выбора флага в Workbooks.OpenText).
	/// </summary>
	public enum XlDataDelimeter {
		Tab,
		Semicolon,
		Comma,
		Space,
		Other
	}

	/// <summary>
	/// Ориентация страницы (значения XlPageOrientation Excel).
	/// </summary>
	public enum XlPageOrientation {
		xlPortrait = 1,
		xlLandscape = 2
	}

	/// <summary>
	/// Размер бумаги (значения XlPaperSize Excel).
	/// </summary>
	public enum XlPaperSize {
		xlPaperLetter = 1,
		xlPaperA3 = 8,
		xlPaperA4 = 9,
		xlPaperA5 = 11
	}
}
