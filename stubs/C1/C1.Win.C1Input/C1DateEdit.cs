// Заменитель поля даты ComponentOne C1DateEdit (сборка C1.Win.C1Input; в NuGet её нет).
// Элемент WinForms на основе TextBox только с теми членами, которые вызывает диалог фильтра 002 (поля дат
// и времени). Value читает и пишет дату в формате FormatType; при проверке (Validating) введённая дата
// переписывается в этот формат, пустое или не являющееся датой значение Value даёт пустое поле.
// Настройки выпадающего календаря хранятся, сам календарь заменитель не показывает.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Win.C1Input
{
	public enum VisualStyle { System }
	/// <summary>Формат поля; вызывающие задают его числом: 18 — дата, 24 — время.</summary>
	public enum FormatTypeEnum { ShortDate = 18, ShortTime = 24 }
	[Flags] public enum PreValidationInheritFlags { }
	public enum DropDownControlButtonFlags { None, DropDown }

	public class DateEditCalendar
	{
		public DateTime[] AnnuallyBoldedDates { get; set; }
		public DateTime[] BoldedDates { get; set; }
		public DateTime[] MonthlyBoldedDates { get; set; }
		public string ClearText { get; set; }
		public string TodayText { get; set; }
		public Font Font { get; set; }
		public Padding Margin { get; set; }
		public DateTime SelectedDate { get; set; }
		public VisualStyle VisualStyleBaseStyle { get; set; }
	}

	public class ErrorInfo
	{
		public bool ShowErrorMessage { get; set; }
	}

	public class PreValidation
	{
		public PreValidationInheritFlags Inherit { get; set; }
	}

	public class C1DateEdit : TextBox, ISupportInitialize
	{
		public C1DateEdit()
		{
			Calendar = new DateEditCalendar();
			ErrorInfo = new ErrorInfo();
			PreValidation = new PreValidation();
			FormatType = FormatTypeEnum.ShortDate;
		}

		public DateEditCalendar Calendar { get; private set; }
		public ErrorInfo ErrorInfo { get; private set; }
		public PreValidation PreValidation { get; private set; }
		public FormatTypeEnum FormatType { get; set; }
		/// <summary>Надпись при поле.</summary>
		public Control Label { get; set; }
		/// <summary>Убирать ли ведущие пробелы введённого текста.</summary>
		public bool TrimStart { get; set; }
		public DropDownControlButtonFlags VisibleButtons { get; set; }

		string Format { get { return FormatType == FormatTypeEnum.ShortTime ? "t" : "d"; } }

		/// <summary>Дата поля или DBNull, если в поле не дата.</summary>
		public object Value
		{
			get
			{
				DateTime d;
				return DateTime.TryParse(Text, out d) ? (object)d : DBNull.Value;
			}
			set
			{
				DateTime d;
				if (value is DateTime) Text = ((DateTime)value).ToString(Format);
				else if (value is string && DateTime.TryParse((string)value, out d)) Text = d.ToString(Format);
				else Text = string.Empty;
			}
		}

		// Пока дизайнер задаёт свойства, раскладка поля откладывается.
		void ISupportInitialize.BeginInit() { SuspendLayout(); }
		void ISupportInitialize.EndInit() { ResumeLayout(); }

		protected override void OnValidating(CancelEventArgs e)
		{
			string text = TrimStart ? Text.TrimStart() : Text;
			DateTime d;
			if (DateTime.TryParse(text, out d)) Text = d.ToString(Format);
			else if (text != Text) Text = text;
			base.OnValidating(e);
		}
	}
}
