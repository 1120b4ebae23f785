/*
 * Formats numbers and dates into fixed, culture-independent strings. Numbers use one of two shared
 * NumberFormatInfo objects: Nfi always uses a dot separator, while NfiCustom starts with a comma
 * and can be changed at runtime for the whole process. Dates are built by hand from their
 * components for each DateTimeFormat value.
 */
namespace GaldaTix.Utils
{
  using System;
  using System.Globalization;

  [Microsoft.VisualBasic.CompilerServices.StandardModule]
  public static class Formater
  {
    /// <summary>
    /// Empty group separators mean grouping formats print no thousands separator, so 1234.5m with
    /// "N2" becomes 1234.50.
    /// </summary>
    private static readonly NumberFormatInfo Nfi = new NumberFormatInfo { NumberDecimalSeparator = ".", NumberGroupSeparator = "" };
    /// <summary>
    /// NfiCustom is mutable static state shared by every caller, so changing its separator affects
    /// all later calls that pass useCustomSeparator = true.
    /// </summary>
    private static readonly NumberFormatInfo NfiCustom = new NumberFormatInfo { NumberDecimalSeparator = ",", NumberGroupSeparator = "" };
    private const string DefaultDecimalSeparator = ".";
    
    /// <summary>
    /// Конвертит дату и время <see cref="time"/> в строку в формате
    /// <code>дд.мм.гг чч:мм:сс</code>.
    /// Формат даты является универсальным. Время приводится к локальной временной зоне.
    /// </summary>
    /// <param name="time">Дата и время в формате <see cref="DateTimeKind.Utc"/>.</param>
    /// <returns>Строка, содержащая информацию о преобразованном времени.</returns>
    public static string UtcTimeToString(DateTime time)
    {
      // DateTime.MinValue is treated as no value and yields an empty string.
      if (time == DateTime.MinValue)
      {
        return string.Empty;
      }

      // The ticks are re-tagged as Utc whatever Kind the input has, so ToLocalTime always applies
      // the local offset, and the result reads as dd.MM.yy HH:mm:ss.
      var utcTime = new DateTime(time.Ticks, DateTimeKind.Utc);
      return ToString(utcTime.ToLocalTime(), DateTimeFormat.ddMMyy_HHmmss, DefaultDecimalSeparator);
    }

    public static string ToString(decimal value, bool useCustomSeparator = false)
    {
      return value.ToString(useCustomSeparator ? NfiCustom : Nfi);
    }

    public static string ToString(decimal value, string format, bool useCustomSeparator = false)
    {
      return value.ToString(format, useCustomSeparator ? NfiCustom : Nfi);
    }

    public static string ToString(float value, bool useCustomSeparator = false)
    {
      return value.ToString(useCustomSeparator ? NfiCustom : Nfi);
    }

    public static string ToString(double value, bool useCustomSeparator = false)
    {
      return value.ToString(useCustomSeparator ? NfiCustom : Nfi);
    }

    public static string ToString(double value, string format, bool useCustomSeparator = false)
    {
      return value.ToString(format, useCustomSeparator ? NfiCustom : Nfi);
    }

    public static void SetCustomDecimalSeparator(string customDecimalSeparator)
    {
      NfiCustom.NumberDecimalSeparator = customDecimalSeparator;
    }

    public static void SetDefaultDecimalSeparator()
    {
      // This resets the custom separator to a dot, not to the comma it starts with, so custom and
      // default output then match.
      NfiCustom.NumberDecimalSeparator = DefaultDecimalSeparator;
    }

    /// <summary>
    /// Возвращает дату <paramref name="value"/> в виде дд.мм.гггг.
    /// </summary>
    public static string ToString(DateTime value)
    {
      return ToString(value, DateTimeFormat.ddMMyyyy);
    }

    /// <summary>
    /// Возвращает строку, содержащую представление даты/времени для указанного <paramref name="value"/>.
    /// </summary>
    /// <param name="value">Дата и время, которые необходимо преобразовать в строку.</param>
    /// <param name="dateFormat">Формат выводимой строки.</param>
    /// <param name="dateSeparator">Строка разделител даты.</param>
    /// <returns>Строка, которая содержит дату и время в указанном формате.</returns>
    public static string ToString(DateTime value, DateTimeFormat dateFormat, string dateSeparator = ".")
    {
      // Values are zero-padded with D2, D3 or D4, and dateSeparator joins only the date parts;
      // time parts always use ':' and milliseconds use '.'.
      switch (dateFormat)
      {
        case DateTimeFormat.ddMMyy:
          // Year % 100 keeps only two digits, so years ending in 09 print as 09.
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D2}", dateSeparator, value.Day, value.Month, value.Year % 100);
        case DateTimeFormat.ddMMyyyy:
        case DateTimeFormat.ddmmyyyy:
        case DateTimeFormat.German:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D2}", dateSeparator, value.Day, value.Month, value.Year);
        case DateTimeFormat.MMddyyyy:
        case DateTimeFormat.mmddyyyy:
        case DateTimeFormat.UsFmt:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D4}", dateSeparator, value.Month, value.Day, value.Year);
        case DateTimeFormat.yyyyMMdd:
          return string.Format("{1:D4}{0}{2:D2}{0}{3:D2}", dateSeparator, value.Year, value.Month, value.Day);
        case DateTimeFormat.HHmmss:
          return string.Format("{0:D2}:{1:D2}:{2:D2}", value.Hour, value.Minute, value.Second);
        case DateTimeFormat.HHmmssfff:
          return string.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", value.Hour, value.Minute, value.Second, value.Millisecond);
        case DateTimeFormat.ddMMyy_HHmmss:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}", dateSeparator, value.Day, value.Month, value.Year % 100, value.Hour, value.Minute, value.Second);
        case DateTimeFormat.ddMMyy_HHmmssfff:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}.{7:D3}", dateSeparator, value.Day, value.Month, value.Year % 100, value.Hour, value.Minute, value.Second, value.Millisecond);
        case DateTimeFormat.MMddyyyy_HHmmss:
        case DateTimeFormat.English:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D4} {4:D2}:{5:D2}:{6:D2}", dateSeparator, value.Month, value.Day, value.Year, value.Hour, value.Minute, value.Second);
        case DateTimeFormat.MMddyyyy_HHmmssfff:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D4} {4:D2}:{5:D2}:{6:D2}.{7:D3}", dateSeparator, value.Month, value.Day, value.Year, value.Hour, value.Minute, value.Second, value.Millisecond);
        case DateTimeFormat.yyyyMMdd_HHmmss:
        case DateTimeFormat.SqlDateTime:
          return string.Format("{1:D4}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}", dateSeparator, value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second);
        case DateTimeFormat.yyyyMMdd_HHmmssfff:
          return string.Format("{1:D4}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}.{7:D3}", dateSeparator, value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Millisecond);
        // ISO ignores dateSeparator and joins year, month and day with no separator.
        case DateTimeFormat.ISO:
          return string.Format("{0:D4}{1:D2}{2:D2}", value.Year, value.Month, value.Day);
        case DateTimeFormat.DateTime:
        case DateTimeFormat.LocalDateTime24:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D4} {4:D2}:{5:D2}:{6:D2}", dateSeparator, value.Day, value.Month, value.Year, value.Hour, value.Minute, value.Second);
        case DateTimeFormat.LocalDateTime1:
          return string.Format("{1:D2}{0}{2:D2}{0}{3:D4} {4:D2}:{5:D2}", dateSeparator, value.Day, value.Month, value.Year, value.Hour, value.Minute);
      }

      // Any format not handled above yields an empty string.
      return string.Empty;
    }
  }
}
