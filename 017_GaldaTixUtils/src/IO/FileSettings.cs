namespace GaldaTix.Utils.IO
{
  using System;
  using System.Collections.Generic;
  using System.Globalization;
  using System.IO;
  using System.Text;

  /// <summary>
  /// Файл настроек из строк вида "ключ=значение".
  /// </summary>
  public sealed class FileSettings
  {
    private readonly Dictionary<string, string> values;

    /// <summary>
    /// Читает файл настроек.
    /// </summary>
    /// <param name="fileName">Имя файла.</param>
    /// <param name="ignoreCase">Не различать регистр ключей.</param>
    public FileSettings(string fileName, bool ignoreCase)
    {
      values = new Dictionary<string, string>(ignoreCase ? StringComparer.OrdinalIgnoreCase : StringComparer.Ordinal);
      foreach (var line in File.ReadAllLines(fileName, Encoding.UTF8))
      {
        var index = line.IndexOf('=');
        if (index <= 0 || line.TrimStart().StartsWith(";"))
        {
          continue;
        }

        values[line.Substring(0, index).Trim()] = line.Substring(index + 1).Trim();
      }
    }

    /// <summary>
    /// Значение по ключу или null, если ключа в файле нет.
    /// </summary>
    public string this[string key]
    {
      get
      {
        string value;
        return values.TryGetValue(key, out value) ? value : null;
      }
    }

    /// <summary>
    /// Записывает настройки в файл (значения в инвариантной культуре).
    /// </summary>
    public static void WriteFile(string fileName, Dictionary<string, object> settings)
    {
      var sb = new StringBuilder();
      foreach (var pair in settings)
      {
        sb.AppendFormat("{0}={1}", pair.Key, Convert.ToString(pair.Value, CultureInfo.InvariantCulture)).AppendLine();
      }

      File.WriteAllText(fileName, sb.ToString(), Encoding.UTF8);
    }
  }
}
