using System;
using System.IO;
using GaldaTix.MarketService;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Threading;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Класс реализуюший службу синхронизации Веб магазина.
	/// </summary>
	public sealed class Service : MarshalByRefObject, IMarketService
	{
		/// <summary>
		/// Имя файла в котором записывается лог.
		/// </summary>
		private const string BaseLogFileName = "WebMagazin";
		private static LogFile log;


		/// <summary>
		/// Основной поток в котором обабатываются обмены базы Маркета и Веб магазинов
		/// </summary>
		private WebMagazinService mainThread;

		private readonly object syncMainThread = new object();

		/// <summary>
		/// Создает службу WebMagazinSync
		/// </summary>
		/// <param name="serviceUtilsObj">Интерфейс вспомагательных сервисных методов.</param>
		public Service(IServiceUtils serviceUtilsObj)
		{
			ServiceUtils = serviceUtilsObj;
		}

		/// <summary>
		/// Разрушает службу WebMagazinSync
		/// </summary>
		~Service()
		{
			ServiceUtils = null;
			DoneLog();
		}

		/// <summary>
		/// Вспомогательный класс для сервисов.
		/// </summary>
		public static IServiceUtils ServiceUtils { get; private set; }

		#region Члены IMarketService

		/// <summary>
		/// Имя сервиса.
		/// </summary>
		public string Name
		{
			get
			{
				return "WebMagazinSync";
			}
		}

		/// <summary>
		/// Показывает запущен ли сервис или остановлен.
		/// </summary>
		public bool Running
		{
			get
			{
				lock (syncMainThread)
					return mainThread != null;
			}
		}

		/// <summary>
		/// Описание сервиса
		/// </summary>
		public string Description
		{
			get
			{
				return "Синхронизация Веб магазина и базы Маркета";
			}
		}

		#endregion

		/// <summary>
		/// Интерфейс для записи события в лог.
		/// </summary>
		[CLSCompliant(false)]
		public static ILog Log
		{
			get
			{
				ILog result = log;
				return result ?? GaldaTix.Utils.Logging.Log.Null;
			}
		}

		/// <summary>
		/// Запускает Службу синхронизации Веб магазина
		/// </summary>
		/// <returns>Успещно-true, иначе false</returns>
		public bool Start()
		{
			lock (syncMainThread)
			{
				if (mainThread == null)
				{
					try
					{
						//Инициализирем лог
						InitLog();
						//Запускаем основной рабочий поток
						mainThread = new WebMagazinService();
						//Записываем событие об удачном запуске.
						ServiceEventLog.Information("Служба запущена");
						Log.WriteLine("Служба запущена");
					}
					catch
					{
						mainThread = null;
						throw;
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Остановка Службы
		/// </summary>
		public void Stop()
		{
			lock (syncMainThread)
			{
				//Если сервис не запущен тогда оходим
				if (mainThread == null)
					return;
				//Закрываем основной рабочий поток
				mainThread.Dispose();
				mainThread = null;
				ServiceEventLog.Information("Служба остановлена");
				Log.WriteLine("Служба остановлена");
			}
		}

		/// <summary>
		/// Создает объект LogFile
		/// </summary>
		private static void InitLog()
		{
			log = new LogFile(Path.Combine(Path.GetTempPath(), BaseLogFileName), true);
		}

		/// <summary>
		/// Освобождает занятые ресурсы объекта LogFile
		/// </summary>
		private static void DoneLog()
		{
			if (log == null)
				return;
			log.Dispose();
			log = null;
		}
	}
}
