using System;
using System.IO;
using System.Text;
using GaldaTix.Utils;
using GaldaTix.Utils.Cryptography;
using GaldaTix.Utils.Logging;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Вспомагательные функции
	/// </summary>
	internal static class Utils
	{
		/// <summary>
		/// Делегат выполнения действия дополнительной попытки для удачного завершения.
		/// </summary>
		/// <param name="iteration">Номер попытки.</param>
		/// <param name="state">Состояние.</param>
		/// <returns>True - если успешно завершено, иначе False.</returns>
		public delegate bool RetryAction<in T>(int iteration, T state);

		/// <summary>
		/// Выполняет дополнительные попытки для удачного завершения
		/// </summary>
		/// <param name="retryCount">Количество требуемых попыток</param>
		/// <param name="action">Действие</param>
		/// <param name="state">Состояние</param>
		/// <returns>True - если удачно, иначе False.</returns>
		public static bool RetryExecute<T>(int retryCount, RetryAction<T> action,T state)
		{
			if (action == null)
				throw new ArgumentNullException("action");
			if (retryCount == 0)
				throw new ArgumentException("retryCount равен нулю");

			bool flag = false;
			for (int i = 0; i < retryCount; i++)
			{
				flag = action(i, state);
				if (flag)
					break;
			}
			return flag;
		}
		/// <summary>
		/// Выполняет дополнительные попытки для удачного завершения
		/// </summary>
		/// <param name="retryCount">Количество требуемых попыток</param>
		/// <param name="action">Действие</param>
		/// <param name="state">Состояние</param>
		/// <returns>True - если удачно, иначе False.</returns>
		public static bool RetryExecute(int retryCount, RetryAction<object> action, object state)
		{
			return RetryExecute<object>(retryCount,action,state);
		}

		public static void ReportException(ILog log, string message, Exception exception)
		{
			if (log == null)
				throw new ArgumentNullException("log");
			if (string.IsNullOrEmpty(message))
				throw new ArgumentNullException("message");
			if (exception == null)
				throw new ArgumentNullException("exception");
			using (ILog trace = log.BeginContext())
			{
				trace.WriteLine(message);
				trace.WriteLine("Исключение:");
				trace.WriteLine(exception.ToStringAdvanced());
			}
		}

		/// <summary>
		/// Удаление файла, если прозошло ошибка не реагируем.
		/// </summary>
		/// <param name="fileName">Имя файла.</param>
		public static void DeleteFileSilent(string fileName)
		{
			if (string.IsNullOrEmpty(fileName))
				throw new ArgumentNullException("fileName");
			try
			{
				File.Delete(fileName);
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Преобразует не строкове значение в строку для запроса к SQL серверу MySql
		/// </summary>
		/// <param name="value">Значение</param>
		/// <returns>Строка для запроса к SQL серверу</returns>
		public static string ConvertToString(object value)
		{
			switch (value.GetType().Name)
			{
				case "String":
					return string.Format("'{0}'", PrepareString((string)value));
				case "Boolean":
					return ((bool)value) ? "true" : "false";
				case "Decimal":
					return Formater.ToString((decimal)value, false);
				case "Double":
					return Formater.ToString((double)value, false);
				case "Single":
					return Formater.ToString((float)value, false);
				case "DateTime":
					return string.Format("'{0}'", Formater.ToString((DateTime)value, DateTimeFormat.SqlDateTime, "-"));
				case "DBNull":
					return "NULL";
				default:
					return value.ToString();
			}
		}

		/// <summary>
		/// Подготавливает строку к примению в запросах к SQL серверам MySql и MsSql
		/// </summary>
		/// <param name="s">Строка</param>
		/// <returns>Подготовленную строку</returns>
		public static string PrepareString(string s)
		{
			var sb = new StringBuilder();
			bool changed = false;
			for (int i = 0; i < s.Length; i++)
			{
				if (s[i] == '?' || s[i] == '@' || s[i] == '\\' || s[i] == '\'')
				{
					sb.Append('\\');
					changed = true;
				}
				sb.Append(s[i]);
			}
			return changed ? sb.ToString() : s;
		}

		/// <summary>
		/// Безопасная конвертация значени в строку
		/// </summary>
		/// <param name="value">Значение</param>
		/// <returns>Строка для запроса к SQL серверу</returns>
		public static string SafeConvertToString(object value)
		{
			return value == null || Convert.IsDBNull(value) ? string.Empty : (value.GetType() != typeof(string) ? value.ToString() : (string)value);
		}

		/// <summary>
		/// Шифруем строку
		/// </summary>
		/// <param name="s">Строка для шифрирования</param>
		/// <returns>Буффер шифрованой строки</returns>
		public static byte[] EncodeString(string s)
		{
			byte[] buf = Encoding.UTF8.GetBytes(s);
			for (int i = 0; i < buf.Length; i++)
				buf[i] = (byte)(buf[i] + i);
			return buf;
		}

		/// <summary>
		/// Разшифровка буфера
		/// </summary>
		/// <param name="b">Буфер</param>
		/// <returns>Расшифрованый буффер</returns>
		public static string DecodeBuffer(byte[] b)
		{
			if (b == null || b.Length == 0)
				return String.Empty;
			for (int i = 0; i < b.Length; i++)
				b[i] = (byte)(b[i] - i);

			return Encoding.UTF8.GetString(b);
		}

		public static string ToMySqlBinaryString(byte[] buffer)
		{
			if (buffer == null || buffer.Length == 0)
				return "NULL";
			var sb = new StringBuilder("0x");
			for (int i = 0; i < buffer.Length; i++)
				sb.Append(buffer[i].ToString("X2"));

			return sb.ToString();
		}

		public static string ToMySqlBinaryString(CryptData cryptData)
		{
			try
			{
				return ToMySqlBinaryString(EncodeString(cryptData.DecryptString()));
			}
			catch
			{
				return string.Empty;
			}
		}
	}
}
