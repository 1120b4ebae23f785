using System.Reflection;

namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Шрифт.
	/// </summary>
	public class Font 
	{
		/// <summary>
		/// Объект шрифта.
		/// </summary>
		private readonly object _font;
		
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="font"></param>
		public Font(object font) {
			_font = font;
		}
		
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="name"></param>
		/// <param name="size"></param>
		public Font(string name = "", int size = 0) {
			_font = new FontValues();
			Name = name;
			Size = size;
		}
		
		/// <summary>
		/// Имя.
		/// </summary>
		public string Name {
			get {
				return _font.GetType().InvokeMember(
					"Name",
					BindingFlags.GetProperty,
					null,
					_font,
					null).ToString();
			}
			set {
				_font.GetType().InvokeMember(
					"Name",
					BindingFlags.SetProperty,
					null,
					_font,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Размер.
		/// </summary>
		public int Size {
			get {
				return (int)_font.GetType().InvokeMember(
					"Size",
					BindingFlags.GetProperty,
					null,
					_font,
					null);
			}
			set {
				_font.GetType().InvokeMember(
					"Size",
					BindingFlags.SetProperty,
					null,
					_font,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Жирный.
		/// </summary>
		public bool Bold {
			get {
				return (bool)_font.GetType().InvokeMember(
					"Bold",
					BindingFlags.GetProperty,
					null,
					_font,
					null);
			}
			set {
				_font.GetType().InvokeMember(
					"Bold",
					BindingFlags.SetProperty,
					null,
					_font,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Курсив.
		/// </summary>
		public bool Italic {
			get {
				return (bool)_font.GetType().InvokeMember(
					"Italic",
					BindingFlags.GetProperty,
					null,
					_font,
					null);
			}
			set {
				_font.GetType().InvokeMember(
					"Italic",
					BindingFlags.SetProperty,
					null,
					_font,
					new object[] { value });
			}
		}

		/// <summary>
		/// Значения шрифта, не связанного с ячейками: их переносит в диапазон Range.Font.
		/// </summary>
		private class FontValues
		{
			public string Name { get; set; }
			public int Size { get; set; }
			public bool Bold { get; set; }
			public bool Italic { get; set; }
		}
	}
}
