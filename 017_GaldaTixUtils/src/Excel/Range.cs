using System;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Диапазон ячеек рабочего листа.
	/// </summary>
	public class Range : IDisposable 
	{
		/// <summary>
		/// Объект диапазона.
		/// </summary>
		private readonly object _range;
		
		/// <summary>
		/// Код языка для операций с формулами.
		/// </summary>
		private CultureInfo _formulaCulture;
		

		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="range"></param>
		public Range(object range) {
			_range = range;
			
			// Язык для операций с формулами - язык Windows.
			_formulaCulture = CultureInfo.CurrentCulture;
		}
		
		#region Значение содержимого ячейки диапазона.
		
		/// <summary>
		/// Значение.
		/// </summary>
		public object Value {
			get {
				return _range.GetType().InvokeMember(
					"Value",
					BindingFlags.GetProperty,
					null,
					_range,
					null);
			}
			
			set {
				_range.GetType().InvokeMember(
					"Value",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Текст.
		/// </summary>
		public string Text {
			get {
				return _range.GetType().InvokeMember(
					"Text",
					BindingFlags.GetProperty,
					null,
					_range,
					null).ToString();
			}
		}
		
		/// <summary>
		/// Код языка для операций с формулами.
		/// </summary>
		public CultureInfo FormulaCulture {
			get {
				return _formulaCulture;
			}
			
			set {
				_formulaCulture = value;
			}
		}
		
		/// <summary>
		/// Формула диапазона (в нотации A1).
		/// </summary>
		public string Formula {
			get {
				return _range.GetType().InvokeMember(
					"Formula",
					BindingFlags.GetProperty,
					null,
					_range,
					null).ToString();
			}
			
			set {
				_range.GetType().InvokeMember(
					"Formula",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value },
					_formulaCulture);
			}
		}
		
		/// <summary>
		/// Формула диапазона (в нотации R1C1).
		/// </summary>
		public string FormulaR1C1 {
			get {
				return _range.GetType().InvokeMember(
					"FormulaR1C1",
					BindingFlags.GetProperty,
					null,
					_range,
					null).ToString();
			}
			
			set {
				_range.GetType().InvokeMember(
					"FormulaR1C1",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value },
					_formulaCulture);
			}
		}
		
		/// <summary>
		/// Количество объектов в коллекции.
		/// </summary>
		public int Count {
			get {
				return (int)_range.GetType().InvokeMember(
					"Count",
					BindingFlags.GetProperty,
					null,
					_range,
					null,
					_formulaCulture);
			}
		}
		
		/// <summary>
		/// Строки.
		/// </summary>
		public Range Rows {
			get {
				return new Range(_range.GetType().InvokeMember(
					"Rows",
					BindingFlags.GetProperty,
					null,
					_range,
					null));
			}
		}
		
		/// <summary>
		/// Выделяет ячейки определённого типа в дипапазоне.
		/// </summary>
		/// <param name="xlCellType"></param>
		/// <param name="Value"></param>
		/// <returns></returns>
		public Range SpecialCells(XlCellType xlCellType, object Value) {
			return new Range(_range.GetType().InvokeMember(
					"SpecialCells",
					BindingFlags.InvokeMethod,
					null,
					_range,
					new object[]{
						xlCellType,
						Value
					}));
		}
		
		/// <summary>
		/// Выделяет ячейки определённого типа в дипапазоне.
		/// </summary>
		/// <param name="xlCellType"></param>
		/// <returns></returns>
		public Range SpecialCells(XlCellType xlCellType) {
			return new Range(_range.GetType().InvokeMember(
					"SpecialCells",
					BindingFlags.InvokeMethod,
					null,
					_range,
					new object[]{
						xlCellType
					}));
		}

		/// <summary>
		/// Номер строки.
		/// </summary>
		public int Row {
			get {
				return (int)_range.GetType().InvokeMember(
					"Row",
					BindingFlags.GetProperty,
					null,
					_range,
					null);
			}
		}
		
		/// <summary>
		/// Выбрать диапазон ячеек.
		/// </summary>
		public void Select() {
			_range.GetType().InvokeMember(
				"Select",
				BindingFlags.InvokeMethod,
				null,
				_range,
				null);
		}
		
		/// <summary>
		/// Очистить диапазон ячеек.
		/// </summary>
		public void Clear() {
			_range.GetType().InvokeMember(
				"Clear",
				BindingFlags.InvokeMethod,
				null,
				_range,
				null);
		}
		
		/// <summary>
		/// Формат ячейки (код числа, даты, времени...)
		/// </summary>
		public object NumberFormat {
			get {
				return _range.GetType().InvokeMember(
					"NumberFormat",
					BindingFlags.GetProperty,
					null,
					_range,
					null);
			}
			set {
				_range.GetType().InvokeMember(
					"NumberFormat",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Ширина столбца. 
		/// </summary>
		public double ColumnWidth {
			get {
				return Convert.ToDouble(_range.GetType().InvokeMember(
					"ColumnWidth",
					BindingFlags.GetProperty,
					null,
					_range,
					null));
			}
			set {
				_range.GetType().InvokeMember(
					"ColumnWidth",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value > 255 ? 255 : value });
			}
		}
		
		/// <summary>
		/// Высота строки. 
		/// </summary>
		public double RowHeight {
			get {
				return Convert.ToDouble(_range.GetType().InvokeMember(
					"RowHeight",
					BindingFlags.GetProperty,
					null,
					_range,
					null));
			}
			set {
				_range.GetType().InvokeMember(
					"RowHeight",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value > 255 ? 255 : value });
			}
		}
		
		/// <summary>
		/// Вертикальное выравнивание. 
		/// </summary>
		public XlVerticalAlignment VerticalAlignment {
			get {
				return (XlVerticalAlignment)_range.GetType().InvokeMember(
					"VerticalAlignment",
					BindingFlags.GetProperty,
					null,
					_range,
					null);
			}
			set {
				_range.GetType().InvokeMember(
					"VerticalAlignment",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Горизонтальное выравнивание. 
		/// </summary>
		public XlHorisontalAlignment HorizontalAlignment {
			get {
				return (XlHorisontalAlignment)_range.GetType().InvokeMember(
					"HorizontalAlignment",
					BindingFlags.GetProperty,
					null,
					_range,
					null);
			}
			set {
				_range.GetType().InvokeMember(
					"HorizontalAlignment",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Объединить ячейки диапазона.
		/// </summary>
		/// <param name="horisontalAlignment"></param>
		/// <param name="verticalAlignment"></param>
		public void SetMerge(
			XlHorisontalAlignment horisontalAlignment = XlHorisontalAlignment.xlGeneral,
			XlVerticalAlignment verticalAlignment = XlVerticalAlignment.xlGeneral) {
			_range.GetType().InvokeMember(
				"MergeCells",
				BindingFlags.SetProperty,
				null,
				_range,
				new object[] { true });
			
			HorizontalAlignment = horisontalAlignment;
			VerticalAlignment = verticalAlignment;
		}
		
		/// <summary>
		/// Установить границы для ячеек диапазона.
		/// </summary>
		public void SetBorders() {
			// Определяем объект Borders.
			var borders = _range.GetType().InvokeMember(
				"Borders",
				BindingFlags.GetProperty,
				null,
				_range,
				null);
			
			// Определяем параметры линии границы
			borders.GetType().InvokeMember(
				"LineStyle",
				BindingFlags.SetProperty,
				null,
				borders,
				new object[] { 1 }); // Сплошная линия	
			
		}
		
		/// <summary>
		/// Установить цвет для ячеек диапазона.
		/// </summary>
		/// <param name="color"></param>
		public void SetColor (int color) {
			// Определяем объект интирьера диапазона ячеек.
			var borders = _range.GetType().InvokeMember(
				"Interior",
				BindingFlags.GetProperty,
				null,
				_range,
				null);
			
			borders.GetType().InvokeMember(
				"Color",
				BindingFlags.SetProperty,
				null,
				borders,
				new object[] { color });
		}

		/// <summary>
		/// Установить шерифт для ячеек диапазона.
		/// </summary>
		public Font Font {
			get {
				return new Font(_range.GetType().InvokeMember(
					"Font",
					BindingFlags.GetProperty,
					null,
					_range,
					null));
			}
			
			set {
				var font = _range.GetType().InvokeMember(
					"Font",
					BindingFlags.GetProperty,
					null,
					_range,
					null);
				if(value.Name != "") {
					font.GetType().InvokeMember(
					"Name",
					BindingFlags.SetProperty,
					null,
					font,
					new object[] { value.Name });
				}
				
				if(value.Size != 0) {
					font.GetType().InvokeMember(
						"Size",
						BindingFlags.SetProperty,
						null,
						font,
						new object[] { value.Size });
				}
			}
		}
		
		/// <summary>
		/// Преобразует формат текста в ячейке.
		/// </summary>
		/// <param name="start">Начальный символ</param>
		/// <param name="length">Длина</param>
		/// <param name="color">Цвет</param>
		/// <param name="fontStyle">Форматирование</param>
		/// <param name="fontSize">Размер шрифта</param>
		public void SetTextFormat(int start, int length, int color, string fontStyle, int fontSize) {
			var parameters = new object[] { start , length };
			var objChars = _range.GetType().InvokeMember(
				"Characters",
				BindingFlags.GetProperty,
				null,
				_range,
				parameters);
			var font = objChars.GetType().InvokeMember(
				"Font",
				BindingFlags.GetProperty,
				null,
				objChars,
				null);
			
			font.GetType().InvokeMember(
				"ColorIndex",
				BindingFlags.SetProperty,
				null,
				font,
				new object[] { color });
			font.GetType().InvokeMember(
				"FontStyle",
				BindingFlags.SetProperty,
				null,
				font,
				new object[] { fontStyle });
			font.GetType().InvokeMember(
				"Size",
				BindingFlags.SetProperty,
				null,
				font,
				new object[] { fontSize });			
		}
		
		/// <summary>
		/// Перенос текста в ячейке.
		/// </summary>
		public bool WrapText {
			get {
				return Convert.ToBoolean(_range.GetType().InvokeMember(
					"WrapText",
					BindingFlags.GetProperty,
					null,
					_range,
					null));
			}
			set {
				_range.GetType().InvokeMember(
					"WrapText",
					BindingFlags.SetProperty,
					null,
					_range,
					new object[] { value });
			}
		}
		
		#endregion

		/// <inheritdoc/>
		public void Dispose() {
			if (Marshal.IsComObject(_range)) Marshal.ReleaseComObject(_range);
			GC.GetTotalMemory(true);
		}
	}
}
