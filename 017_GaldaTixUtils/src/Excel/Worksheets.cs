using System.Reflection;

namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Листы книги.
	/// </summary>
	public class Worksheets {
		/// <summary>
		/// Объект листов книги.
		/// </summary>
		private readonly object _worksheets;
		
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="worksheets">Объект листов книги.</param>
		public Worksheets(object worksheets) {
			_worksheets = worksheets;
		}
		
		#region Получение листов книги
		
		/// <summary>
		/// Получить лист по индексу.
		/// </summary>
		/// <param name="index">Индекс листа</param>
		/// <returns>Ссылка на лист.</returns>
		public Worksheet GetWorksheet(int index) {
			return new Worksheet(_worksheets.GetType().InvokeMember(
				"Item",
				BindingFlags.GetProperty,
				null,
				_worksheets,
				new object[] { index }));
		}
		
		/// <summary>
		/// Добавить новый лист к книге.
		/// </summary>
		/// <returns>Ссылка на лист.</returns>
		public Worksheet Add() {
			return new Worksheet(_worksheets.GetType().InvokeMember(
				"Add",
				BindingFlags.InvokeMethod,
				null,
				_worksheets,
				null));
		}
		
		#endregion
	}
}
