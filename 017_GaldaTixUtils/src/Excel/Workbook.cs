using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Книга Excel.
	/// </summary>
	public class Workbook {  
		/// <summary>
		/// Объект книги.
		/// </summary>
		private readonly object _workbook;
		
		/// <summary>
		/// Конструктор книги.
		/// </summary>
		/// <param name="workbook"></param>
		public Workbook(object workbook) {
			_workbook = workbook;
		}
		
		#region Сохранение и закрытие книги

		/// <summary>
		/// Сохранить книгу в файле той же книги.
		/// </summary>
		public void Save() {
			_workbook.GetType().InvokeMember(
				"SaveAs",
				BindingFlags.InvokeMethod,
				null,
				_workbook,
				null);
		}
		
		/// <summary>
		/// Проверка на совместимость с предыдущими версиями Excel.
		/// </summary>
		public bool CheckCompatibility {
			get {
				return Convert.ToBoolean(_workbook.GetType().InvokeMember(
					"CheckCompatibility",
					BindingFlags.GetProperty,
					null,
					_workbook,
					null));
			}
			
			set {
				_workbook.GetType().InvokeMember(
					"CheckCompatibility",
					BindingFlags.SetProperty,
					null,
					_workbook,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Сохранить книгу.
		/// </summary>
		/// <param name="fileName"></param>
		public void SaveAs(string fileName) {
			// Определяем формат файла.
			XlFileFormat fileFormat;
			switch(Path.GetExtension(fileName)) {
					case ".xls":
						fileFormat = XlFileFormat.XlExcel8;
						break;
					case ".xlt":
						fileFormat = XlFileFormat.XlTemplate8;
						break;
					case ".xlsx":
						fileFormat = XlFileFormat.XlOpenXMLWorkbook;
						break;
					case ".xlsm":
						fileFormat = XlFileFormat.XlOpenXMLWorkbookMacroEnabled;
						break;
					case ".xltx":
						fileFormat = XlFileFormat.XlOpenXMLTemplate;
						break;
					case ".xltm":
						fileFormat = XlFileFormat.XlOpenXMLTemplateMacroEnabled;
						break;
					
					case ".txt":
						fileFormat = XlFileFormat.XlCurrentPlatformText;
						break;
					case ".csv":
						fileFormat = XlFileFormat.XlCSV;
						break;
					
					default:
						fileFormat = XlFileFormat.XlExcel8;
						fileName = string.Format("{0}.{1}", fileName, "xls");
						break;
			}
			
			SaveAs(fileName, fileFormat);
		}
		
		/// <summary>
		/// Сохранить книгу.
		/// </summary>
		/// <param name="fileName">Имя файла шаблона.</param>
		/// <param name="fileFormat">Формат файла.</param>
		private void SaveAs(string fileName, XlFileFormat fileFormat) {
			_workbook.GetType().InvokeMember(
				"SaveAs",
				BindingFlags.InvokeMethod,
				null,
				_workbook,
				new object[] {
					fileName,      // FileName
					fileFormat,    // XlFileFormat
					Type.Missing,  // Password
					Type.Missing,  // WriteResPassword
					Type.Missing,  // ReadOnlyRecommended
					false,         // CreateBackup
					Type.Missing,  // XlSaveAsAccessMode
					Type.Missing,  // ConflictResolution
					Type.Missing,  // AddToMru
					Type.Missing,  // TextCodepage
					Type.Missing,  // TextVisualLayout
					true });       // Local
		}
		
		/// <summary>
		/// Сохранить копию книги в файле.
		/// </summary>
		/// <param name="fileName">Имя файла шаблона.</param>
		public void SaveCopyAs(string fileName) {
			_workbook.GetType().InvokeMember(
				"SaveCopyAs",
				BindingFlags.InvokeMethod,
				null,
				_workbook,
				new object[] { fileName });
		}

		/// <summary>
		/// Книга сохранена.
		/// </summary>
		public bool Saved {
			get {
				return Convert.ToBoolean(_workbook.GetType().InvokeMember(
					"Saved",
					BindingFlags.GetProperty,
					null,
					_workbook,
					null));
			}
			
			set {
				_workbook.GetType().InvokeMember(
					"Saved",
					BindingFlags.SetProperty,
					null,
					_workbook,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Закрыть книгу.
		/// </summary>
		public void Close() {
			_workbook.GetType().InvokeMember(
					"Close",
					BindingFlags.InvokeMethod,
					null,
					_workbook,
					null);
			if (Marshal.IsComObject(_workbook)) Marshal.ReleaseComObject(_workbook);
			GC.GetTotalMemory(true);
		}
		
		/// <summary>
		/// Листы.
		/// </summary>
		public Worksheets Worksheets {
			get {
				return new Worksheets(_workbook.GetType().InvokeMember(
					"Worksheets",
					BindingFlags.GetProperty,
					null,
					_workbook,
					null));
			}
		}

		#endregion
	}
}
