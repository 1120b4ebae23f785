namespace GaldaTix.Utils
{
  using System;
  using System.Text;

  using GaldaTix.Utils.Cryptography;

  /// <summary>
  /// Содержит набо методов и свойств, упрощающих преобразование типов.
  /// </summary>
  public static class ConvertUtils
  {
    /// <summary>
    /// Безопасно преобразует значение объекта в тип <see cref="DateTime"/>.
    /// Если объект имеет значение <code>null</code> или база данных, то возвращается значение <see cref="DateTime.MinValue"/>.
    /// </summary>
    /// <param name="dateTimeValue">Значение, представлящее дату.</param>
    /// <returns>Если <see cref="dateTimeValue"/> имеет значение <code>null</code> или база данных, то возвращается <see cref="DateTime.MinValue"/>.
    /// Иначе возвращается значение приведения <see cref="dateTimeValue"/> к типу <see cref="DateTime"/>.</returns>
    public static DateTime SafeCastDateTime(this object dateTimeValue)
    {
      if (dateTimeValue == null || Convert.IsDBNull(dateTimeValue))
      {
        return DateTime.MinValue;
      }

      return (DateTime)dateTimeValue;
    }

    /// <summary>
    /// Безопасно преобразует значение объекта в тип <see cref="String"/>.
    /// </summary>
    /// <param name="stringValue">Значение, представлящее произвольную строку.</param>
    /// <returns>Если <see cref="stringValue"/> имеет значение <code>null</code> или база данных, то возвращается <code>null</code>.
    /// Иначе возвращается значение приведения <see cref="stringValue"/> к типу <see cref="string"/>.</returns>
    public static string SafeCastToString(object stringValue)
    {
      if (stringValue == null || Convert.IsDBNull(stringValue))
      {
        return null;
      }

      return (string)stringValue;
    }

    /// <summary>
    /// Конвертит значение типа <see cref="DateTime"/> в строку, понятную SQL-серверу для указанной 
    /// <paramref name="value"/> даты и времени в определенной культуре.
    /// </summary>
    /// <param name="value">Дата и время, которые необходимо конвертировать.</param>
    /// <returns>Строка, готовая для передачи в качестве параметра для команд SQL-сервера.</returns>
    public static string DateTimeToSqlString(DateTime value)
    {
      var sb = new StringBuilder();
      sb.Append("CONVERT(DATETIME, '");
      sb.AppendFormat("{1:D4}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}.{7:D3}", '-', value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Millisecond); 
      sb.Append("', 102)");
      return sb.ToString();
    }

    /// <summary>
    /// Безопасно приводит значение типа <see cref="Object"/> к типу <see cref="byte"/>.
    /// Возвращает <code>null</code>, если данные не могут быть привеведены к <see cref="byte"/>[]
    /// или они представляют из себя <see cref="DBNull"/>.
    /// </summary>
    /// <param name="data"></param>
    /// <returns>Возвращает результат приведения к типу <see cref="byte"/>[] или <code>null</code>.</returns>
    public static byte[] SafeCastBlob(object data)
    {
      if (data == null || Convert.IsDBNull(data))
      {
        return null;
      }

      return (byte[])data;
    }

    /// <summary>
    /// Безопасно приводит значение типа <see cref="Object"/> к типу <see cref="CryptData"/>.
    /// Возвращает <see cref="CryptData.Empty"/>, если данные не могут быть привеведены к <see cref="byte"/>[]
    /// или они представляют из себя <see cref="DBNull"/>.
    /// </summary>
    /// <param name="data"></param>
    /// <returns>Возвращает результат приведения к типу <see cref="CryptData"/> или <see cref="CryptData.Empty"/>.</returns>
    public static CryptData SafeCastBlobToCryptData(this object data)
    {
      if (data == null || Convert.IsDBNull(data))
      {
        return CryptData.Empty;
      }

      return new CryptData((byte[])data);
    }
  }
}
