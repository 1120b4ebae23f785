using System;
using System.Diagnostics;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Имя источника для событий при работе с Журналом событий (и для фильтрации для просмотра в Журнале событий).
	/// Этот же тип имени сервиса отображается в параметрах сервиса.
	/// </summary>
	public sealed class ServiceEventLog : IDisposable
	{
		/// <summary>
		/// Тип имени источника событий при работе с Журналом событий (и для фильтрации для просмотра в Журнале событий).
		/// Этот же тип имени сервиса отображается в параметрах сервиса.
		/// </summary>
		private const string EventSourceType = "WebMagazinSync";

		private static readonly object SyncInstance = new object();
		private static ServiceEventLog instance;

		private EventLog eventLog;

		/// <summary>
		/// Создает обьект ServiceEventLog.
		/// </summary>
		private ServiceEventLog()
		{
			eventLog = new EventLog { Source = EventSourceType };
		}

		/// <summary>
		/// Уничтожает обьект ServiceEventLog.
		/// </summary>
		~ServiceEventLog()
		{
			DisposeCore();
		}

		private void DisposeCore()
		{
			if (eventLog != null)
			{
				eventLog.Dispose();
				eventLog = null;
			}
			lock (SyncInstance)
				instance = null;
		}

		/// <summary>
		/// Записывает в лог информационное сообщение
		/// </summary>
		/// <param name="message">Сообщение</param>
		public static void Information(string message)
		{
			Instance.WriteMessageCore(EventLogEntryType.Information, message);
		}

		/// <summary>
		/// Записывает в лог сообщение-предупреждение
		/// </summary>
		public static void Warrning(string message)
		{
			Instance.WriteMessageCore(EventLogEntryType.Warning, message);
		}

		public static void Warrning(string message, Exception exception)
		{
			string text = message;
			if (exception != null)
				text = text + Environment.NewLine + exception.Message;

			Warrning(text);
		}

		/// <summary>
		/// Записывает в лог сообщение об ошибке
		/// </summary>
		public static void Error(string message)
		{
			Instance.WriteMessageCore(EventLogEntryType.Error, message);
		}

		/// <summary>
		/// Записывает в лог сообщение об ошибке
		/// </summary>
		/// <param name="message">Сообщение</param>
		/// <param name="exception">Возникшее исключение</param>
		public static void Error(string message, Exception exception)
		{
			if (exception == null)
				throw new ArgumentNullException("exception");

			Error(string.Format("{0}\nИсключение:\n{1}", message, exception.Message));
		}

		public static void WriteMessage(EventLogEntryType eventType, string message)
		{
			Instance.WriteMessageCore(eventType, message);
		}

		private void WriteMessageCore(EventLogEntryType eventType, string message)
		{
			eventLog.WriteEntry(message, eventType);
		}

		/// <summary>
		/// Синхронизированный singleton экземпляр обьекта.
		/// </summary>
		private static ServiceEventLog Instance
		{
			get
			{
				if (instance == null)
					lock (SyncInstance)
						if (instance == null)
							instance = new ServiceEventLog();
				return instance;
			}
		}

		public void Dispose()
		{
			DisposeCore();
			GC.SuppressFinalize(this);
		}
	}
}
