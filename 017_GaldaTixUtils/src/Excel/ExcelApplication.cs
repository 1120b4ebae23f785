/*
 * Starts an Excel instance through late-bound COM automation and drives it by reflection: each
 * property and method passes a member name to InvokeMember on the object returned by CreateObject,
 * so a misspelled name fails only at run time. The constructor can preset the instance for
 * unattended work, and Workbooks hands the collection to the Workbooks wrapper for further
 * navigation. Quit and Dispose share the _isActive flag, so Dispose quits Excel only if Quit has
 * not already succeeded, then releases the COM reference.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;

namespace GaldaTix.Utils.Excel {
	/// <summary>
	/// Управление процессом Excel.
	/// </summary>
	public class ExcelApplication : IDisposable {
		/// <summary>
		/// Уникальный идентификатор.
		/// </summary>
		public const string UID = "Excel.Application";

		/// <summary>
		/// Объект приложения.
		/// </summary>
		private readonly object _application;

		/// <summary>
		/// Доступность процесса.
		/// </summary>
		private bool _isActive = true;

		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="initForScripting"></param>
		public ExcelApplication(bool initForScripting = true) {
			// Creates a new automation object from the ProgID in UID; every later call goes
			// through this one object.
			_application = Microsoft.VisualBasic.Interaction.CreateObject(UID);
			
			// With initForScripting false the instance keeps Excel's own settings for alerts,
			// redraws, events and save format.
			if (!initForScripting) {
				return;
			}
			
			// Dialogs, redraws and event handlers are switched off so unattended work is not
			// interrupted or slowed; DefaultSaveFormat set to XlExcel8 matches the format
			// Workbook.SaveAs uses for ".xls".
			DisplayAlerts = false;
			ScreenUpdating = false;
			EnableEvents = false;
			DefaultSaveFormat = XlFileFormat.XlExcel8;
		}
		
		/// <summary>
		/// Закрыть.
		/// </summary>
		public void Quit() {
			// Quit takes no arguments, so null is passed as the argument array.
			_application.GetType().InvokeMember(
				"Quit",
				BindingFlags.InvokeMethod,
				null,
				_application,
				null);

			// Cleared only after Quit returns; if the call throws, the flag stays true.
			_isActive = false;
		}
		
		/// <summary>
		/// Отображать на экране.
		/// </summary>
		public bool Visible {
			get {
				// The late-bound result arrives as object, so it is converted rather than cast.
				return Convert.ToBoolean(_application.GetType().InvokeMember(
					"Visible",
					BindingFlags.GetProperty,
					null,
					_application,
					null));
			}
			set {
				_application.GetType().InvokeMember(
					"Visible",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value});
			}
		}
		
		/// <summary>
		/// Книги.
		/// </summary>
		public Workbooks Workbooks {
			get {
				// Every read creates a new wrapper around the collection Excel returns.
				return new Workbooks(_application.GetType().InvokeMember(
					"Workbooks",
					BindingFlags.GetProperty,
					null,
					_application,
					null));
			}
		}
		
		#region Внутренние параметры процесса
		
		/// <summary>
		/// Разделитель десятичных. 
		/// </summary>
		public string DecimalSeparator {
			get {
				return _application.GetType().InvokeMember(
					"DecimalSeparator",
					BindingFlags.GetProperty,
					null,
					_application,
					null).ToString();
			}
			
			set {
				// The value is wrapped in a one-element array because SetProperty takes the new
				// value as its only argument.
				_application.GetType().InvokeMember(
					"DecimalSeparator",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Разделитель групп разрядов. 
		/// </summary>
		public string ThousandsSeparator {
			get {
				return _application.GetType().InvokeMember(
					"ThousandsSeparator",
					BindingFlags.GetProperty,
					null,
					_application,
					null).ToString();
			}
			
			set {
				_application.GetType().InvokeMember(
					"ThousandsSeparator",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Использовать системные разделители. 
		/// </summary>
		public bool UseSystemSeparators {
			get {
				return Convert.ToBoolean(_application.GetType().InvokeMember(
					"UseSystemSeparators",
					BindingFlags.GetProperty,
					null,
					_application,
					null));
			}
			
			set {
				_application.GetType().InvokeMember(
					"UseSystemSeparators",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Разрешить появление системных сообщений. 
		/// </summary>
		public bool DisplayAlerts {
			get {
				return Convert.ToBoolean(_application.GetType().InvokeMember(
					"DisplayAlerts",
					BindingFlags.GetProperty,
					null,
					_application,
					null));
			}
			
			set {
				_application.GetType().InvokeMember(
					"DisplayAlerts",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Включить обновление экрана при изменении констант рабочей поверхности. 
		/// </summary>
		public bool ScreenUpdating {
			get {
				return Convert.ToBoolean(_application.GetType().InvokeMember(
					"ScreenUpdating",
					BindingFlags.GetProperty,
					null,
					_application,
					null));
			}
			
			set {
				_application.GetType().InvokeMember(
					"ScreenUpdating",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value });
			}
		}

		/// <summary>
		/// Включить события при изменении констант рабочей поверхности. 
		/// </summary>
		public bool EnableEvents {
			get {
				return Convert.ToBoolean(_application.GetType().InvokeMember(
					"EnableEvents",
					BindingFlags.GetProperty,
					null,
					_application,
					null));
			}
			
			set {
				_application.GetType().InvokeMember(
					"EnableEvents",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value });
			}
		}
		
		/// <summary>
		/// Формат сохранения книги. 
		/// </summary>
		public XlFileFormat DefaultSaveFormat {
			get {
				// The boxed number from Excel is cast straight to XlFileFormat.
				return (XlFileFormat)_application.GetType().InvokeMember(
					"DefaultSaveFormat",
					BindingFlags.GetProperty,
					null,
					_application,
					null);
			}
			
			set {
				_application.GetType().InvokeMember(
					"DefaultSaveFormat",
					BindingFlags.SetProperty,
					null,
					_application,
					new object[] { value });
			}
		}
		
		#endregion

		/// <inheritdoc/>
		public void Dispose() {
			// Skipped after an explicit Quit; if Excel was already closed by the user, Quit throws
			// and the exception is swallowed so that the release below still runs.
			if (_isActive) {
				try {
					Quit();
				} catch (Exception) {
					// Приложение закрыто пользователем.
				}
			}
			
			// The IsComObject check avoids calling ReleaseComObject on a plain object.
			// GetTotalMemory(true) forces a garbage collection before returning, and its result is
			// discarded.
			if (Marshal.IsComObject(_application)) Marshal.ReleaseComObject(_application);
			GC.GetTotalMemory(true);
		}
		
	}
}
