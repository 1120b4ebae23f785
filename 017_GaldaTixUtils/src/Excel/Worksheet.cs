using System;
using System.Reflection;

namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Лист Excel.
	/// </summary>
	public class Worksheet {
		/// <summary>
		/// Объект листа.
		/// </summary>
		readonly object _worksheet;
		
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="worksheet">Объект листа.</param>
		public Worksheet(object worksheet) {
			_worksheet = worksheet;
		}
		
		#region Получение ссылок на элементы листа.
		
		/// <summary>
		/// Получить ссылку на диапазон ячеек.
		/// </summary>
		/// <param name="range">Диапазон.</param>
		/// <returns>Ссылка на диапазон ячеек.</returns>
		public Range GetRange(string range) {
			return new Range(_worksheet.GetType().InvokeMember(
											"Range",
											BindingFlags.GetProperty,
											null,
											_worksheet,
											new object[] { range }));
		}
		
		/// <summary>
		/// Получить ссылку на диапазон строк.
		/// </summary>
		/// <param name="range">Диапазон.</param>
		/// <returns>Ссылка на диапазон строк.</returns>
		public Range GetRows(string range) {
			return new Range(_worksheet.GetType().InvokeMember(
											"Rows",
											BindingFlags.GetProperty,
											null,
											_worksheet,
											new object[] { range }));
		}
		
		/// <summary>
		/// Получить ссылку на все строки листа.
		/// </summary>
		/// <returns>Ссылка на диапазон строк.</returns>
		public Range GetRows() {
			return new Range(_worksheet.GetType().InvokeMember(
											"Rows",
											BindingFlags.GetProperty,
											null,
											_worksheet,
											null));
		}
		
		/// <summary>
		/// Получить ссылку на используемый диапазон ячеек.
		/// </summary>
		/// <returns>Ссылка на используемый диапазон ячеек.</returns>
		public Range GetUsedRange() {
			return new Range(_worksheet.GetType().InvokeMember(
											"UsedRange",
											BindingFlags.GetProperty,
											null,
											_worksheet,
											null));
		}
		
		/// <summary>
		/// Получить ссылку на ячейку.
		/// </summary>
		/// <param name="row">Строка.</param>
		/// <param name="col">Столбец.</param>
		/// <returns>Ссылка на ячейку.</returns>
		public Range GetCell(int row, int col) {
			return new Range(_worksheet.GetType().InvokeMember(
											"Cells",
											BindingFlags.GetProperty,
											null,
											_worksheet,
											new object[] { row, col}));
		}
		
		#endregion
		
		#region Редактирование листа
		
		/// <summary>
		/// Установить значение имя листа.
		/// </summary>
		/// <param name="name">Новое имя листа.</param>
		public void SetName(string name) {
			_worksheet.GetType().InvokeMember(
				"Name",
				BindingFlags.SetProperty,
				null,
				_worksheet,
				new object[] { name});
		}
		
		/// <summary>
		/// Определить ориентацию листа.
		/// </summary>
		/// <param name="orientation">Тип ориентации.</param>
		public void SetOrientation(XlPageOrientation orientation) {
			// Определяем объект PageSetup.
			var pageSetup = _worksheet.GetType().InvokeMember(
				"PageSetup",
				BindingFlags.GetProperty,
				null,
				_worksheet,
				null);
			
			// Определяем параметры ориентации листа.
			pageSetup.GetType().InvokeMember(
				"Orientation",
				BindingFlags.SetProperty,
				null,
				pageSetup,
				new object[] { orientation});			
		}
		
		/// <summary>
		/// Определить поля листа.
		/// </summary>
		/// <param name="left">Левое поле.</param>
		/// <param name="right">Правое поле.</param>
		/// <param name="top">Верхнее поле.</param>
		/// <param name="bottom">Нижнее поле.</param>
		public void SetPageMargin(double left, double right, double top, double bottom) {
			// Определяем объект PageSetup.
			var pageSetup = _worksheet.GetType().InvokeMember(
				"PageSetup",
				BindingFlags.GetProperty,
				null,
				_worksheet,
				null);
			
			// Определяем параметры левого поля листа.
			pageSetup.GetType().InvokeMember(
				"LeftMargin",
				BindingFlags.SetProperty,
				null,
				pageSetup,
				new object[] { left});	
			
			// Определяем параметры правого поля листа.
			pageSetup.GetType().InvokeMember(
				"RightMargin",
				BindingFlags.SetProperty,
				null,
				pageSetup,
				new object[] { right});	
			
			// Определяем параметры верхнего поля листа.
			pageSetup.GetType().InvokeMember(
				"TopMargin",
				BindingFlags.SetProperty,
				null,
				pageSetup,
				new object[] { top});	
			
			// Определяем параметры нижнего поля листа.
			pageSetup.GetType().InvokeMember(
				"BottomMargin",
				BindingFlags.SetProperty,
				null,
				pageSetup,
				new object[] { bottom});	
		}

		/// <summary>
		/// Определить размера листа.
		/// </summary>
		/// <param name="size">Размер листа.</param>
		public void SetPageSize(XlPaperSize size) {
			// Определяем объект PageSetup.
			var pageSetup = _worksheet.GetType().InvokeMember(
				"PageSetup",
				BindingFlags.GetProperty,
				null,
				_worksheet,
				null);
			
			// Определяем размер листа.
			pageSetup.GetType().InvokeMember(
				"PaperSize",
				BindingFlags.SetProperty,
				null,
				pageSetup,
				new object[] { size});			
		}
		
		/// <summary>
		/// Установить масштабирование.
		/// </summary>
		/// <param name="percent">Процент.</param>
		public void SetPageZoom(int percent) {
			// Определяем объект PageSetup.
			var pageSetup = _worksheet.GetType().InvokeMember(
				"PageSetup",
				BindingFlags.GetProperty,
				null,
				_worksheet,
				null);
			
			// Определяем масштабирование.
			pageSetup.GetType().InvokeMember(
				"Zoom",
				BindingFlags.SetProperty,
				null,
				pageSetup,
				new object[] { percent });
		}
		#endregion
	}
}
