using System;
using System.Reflection;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Книги.
	/// </summary>
	public class Workbooks {
		
		/// <summary>
		/// Объект книг.
		/// </summary>
		private readonly object _workbooks;
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="workbooks"></param>
		public Workbooks(object workbooks) {
			_workbooks = workbooks;
		}
		
		#region Получение книг
		
		/// <summary>
		/// Получить книгу по индексу.
		/// </summary>
		/// <param name="index">Индекс книги.</param>
		public Workbook GetWorkbook(int index) {
			return new Workbook(_workbooks.GetType().InvokeMember(
					"Item",
					BindingFlags.GetProperty,
					null,
					_workbooks,
					new object[] { index }));
		}
		
		/// <summary>
		/// Добавить книгу.
		/// </summary>
		/// <returns>Ссылка на созданную книгу.</returns>
		public Workbook Add() {
			return new Workbook(_workbooks.GetType().InvokeMember(
				"Add",
				BindingFlags.InvokeMethod,
				null,
				_workbooks,
				null));
		}
		
		/// <summary>
		/// Открыть книгу.
		/// </summary>
		/// <param name="fileName">Имя файла.</param>
		/// <returns>Ссылка на открытую книгу.</returns>
		public Workbook Open(string fileName) {
			return new Workbook(_workbooks.GetType().InvokeMember(
					"Open",
					BindingFlags.InvokeMethod,
					null,
					_workbooks,
				new object[] { fileName }));
		}
		
		/// <summary>
		/// Закрыть книги.
		/// </summary>
		public void Close() {
			_workbooks.GetType().InvokeMember(
					"Close",
					BindingFlags.InvokeMethod,
					null,
					_workbooks,
					null);
			if (Marshal.IsComObject(_workbooks)) Marshal.ReleaseComObject(_workbooks);
			GC.GetTotalMemory(true);
		}
		
		/// <summary>
		/// Открыть в качестве книги текстовый файл.
		/// </summary>
		/// <param name="fileName">Имя файла.</param>
		/// <param name="startRow">Начальная строка.</param>
		/// <param name="textQualifier">Указывает метод управления символами кавычек.</param>
		/// <param name="delimeter">Разделитель данных.</param>
		/// <param name="otherChar">Разделитель, определяемый пользователем.</param>
		/// <param name="fieldInfo">Массив пар чисел определяющих формат данных в каждом столбце.
		/// (1-е число: номер столбца, 2-е чило формат данных (0-default, 1-General, 3-text, 4-MDY date format, 5-DMY date format, 6-YMD date format, 7-MYD date format, 8-DYM date format, 9-YDM date format, 10-Skip column)</param>
		/// <returns>Удачно\неудачно открыт файл.</returns>
		public bool OpenText(string fileName,
		                     int startRow = 1,
		                     XlTextQualifier textQualifier = XlTextQualifier.XlTextQualifierNone,
		                     XlDataDelimeter delimeter = XlDataDelimeter.Semicolon,
		                     char otherChar = '/',
		                     int[,] fieldInfo = null) {
			
			_workbooks.GetType().InvokeMember(
				"OpenText",
				BindingFlags.InvokeMethod,
				null,
				_workbooks,
				new object[] {fileName,                                     // Считываемый файл.
					1251,                                                   // Кодировка символов (1251 - Windows)
					startRow,                                               // Строка с которой начинается обработка данных. 
					1,                                                      // Данные с разделителями.
					textQualifier,                                          // Вид метода управления символами.
					false,                                                  // Считать последовательные разделители одним?
					delimeter == XlDataDelimeter.Tab,                       // Кодируем разделитель табуляции.
					delimeter == XlDataDelimeter.Semicolon,                 // Кодируем разделитель "точка с запятой".
					delimeter == XlDataDelimeter.Comma,                     // Кодируем разделитель запятой.
					delimeter == XlDataDelimeter.Space,                     // Кодируем разделитель пробела.
					delimeter == XlDataDelimeter.Other,                     // Кодируем разделитель, определяемый пользователем.
					delimeter == XlDataDelimeter.Other ? (object)otherChar.ToString() : Type.Missing, // Символ для разделения данных.
					fieldInfo,                                              // Формат данных в столбцах.
					Type.Missing,                                           // Направление текста.
					Type.Missing,                                           // Десятичный разделитель.
					Type.Missing,                                           // Разделитель групп разрядов.
					Type.Missing,                                           // Минус после числа.
					false});                                                // Использовать региональные настройки?
			return true;
		}
		#endregion
	}
}
