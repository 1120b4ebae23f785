using System;
using System.Data.SqlClient;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Частиный случай задачи: import или export.
	/// </summary>
	public abstract class Worker : IDisposable
	{
		private bool disposed;
		private readonly MySqlConnectionController mySqlConnectionController;
		private readonly SqlConnection marketConnection;
		private readonly WebMagazin webMagazin;
		private readonly string marketBaseName;
		private readonly string workerName;
		private readonly ILog log;
		private readonly DebugLog debugLog;
		private readonly string logPrefixStartStop;
		private readonly DateTime startTime;


		/// <summary>
		/// Выполнить работу.
		/// </summary>
		public abstract void DoWork();


		/// <summary>
		/// Создание рабочего класса.
		/// </summary>
		/// <param name="marketConnection">Соединение с Маркетом.</param>
		/// <param name="webMagazin">Веб магазин.</param>
		/// <param name="marketBaseName">Маркет.</param>
		/// <param name="workerName">Имя рабочего класс.</param>
		/// <param name="debugLog">Журнал вывода диагностики.</param>
		/// <param name="logPrefixStartStop">Префек лога начала и конца.</param>
		protected Worker(SqlConnection marketConnection, WebMagazin webMagazin, string marketBaseName, string workerName,
		                 DebugLog debugLog, string logPrefixStartStop)
		{
			this.startTime = DateTime.Now;
			this.marketConnection = marketConnection;
			this.webMagazin = webMagazin;
			this.marketBaseName = marketBaseName;
			this.workerName = workerName;
			this.mySqlConnectionController = new MySqlConnectionController(this.webMagazin.ToMySqlInfo(), 5, Service.Log);
			this.debugLog = debugLog;
			this.logPrefixStartStop = logPrefixStartStop;

			log = Service.Log.BeginContext();
			log.WriteLine(this.logPrefixStartStop);
			log.WriteLine("Начало '{0}' {1} (База: '{2}' Веб магазин: {3})", this.workerName, startTime, marketBaseName, webMagazin.Name);
		}


		/// <summary>
		/// Финализатор класса <see cref="Worker"/>.
		/// </summary>
		~Worker()
		{
			Dispose(false);
		}


		/// <summary>
		/// Возвращает имя базы Маркета.
		/// </summary>
		protected string MarketBaseName
		{
			get { return marketBaseName; }
		}


		/// <summary>
		/// Возвращает соединение с базой Маркета.
		/// </summary>
		protected SqlConnection MarketConnection
		{
			get { return marketConnection; }
		}


		/// <summary>
		/// Возвращает соединение с базой MySql.
		/// </summary>
		protected MySqlConnection MySqlConnection
		{
			get { return mySqlConnectionController.Connection; }
		}


		/// <summary>
		/// Возвращает журнал трассировки.
		/// </summary>
		protected ILog Log
		{
			get { return log; }
		}


		/// <summary>
		/// Возвращает диагностический журнал.
		/// </summary>
		protected DebugLog DebugLog
		{
			get { return debugLog; }
		}


		/// <summary>
		/// Возвращает веб-магазин.
		/// </summary>
		protected WebMagazin WebMagazin
		{
			get { return webMagazin; }
		}


		/// <summary>
		/// Установить входные параметры.
		/// </summary>
		/// <param name="params">Входные параметры.</param>
		public virtual void SetForceParams(object @params)
		{
			
		}


		/// <summary>
		/// Подчищает ресурсы.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}


		/// <summary>
		/// Подчищает ресурсы.
		/// </summary>
		/// <param name="disposing">Признак - вызывается не из финализатора</param>
		protected virtual void Dispose(bool disposing)
		{
			if ( disposed )
				return;

			if ( disposing )
			{
				mySqlConnectionController.Dispose();

				var endTime = DateTime.Now;
				log.WriteLine("Длительность {0}", endTime - startTime);
				log.WriteLine("Конец '{0}' {1}", workerName, endTime);
				log.WriteLine(logPrefixStartStop);
				log.Dispose();
			}

			disposed = true;
		}
	}
}
