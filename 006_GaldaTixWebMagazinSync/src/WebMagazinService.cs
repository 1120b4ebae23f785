using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading;
using GaldaTix.Remoting;
using GaldaTix.Remoting.WebMagazinSync;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Net;
using GaldaTix.Utils.Threading;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Сервис реализующий синхронизацию Веб магазина и базы Маркета
	/// </summary>
	internal sealed class WebMagazinService : MarshalByRefObject, IService
	{
		/// <summary>
		/// Клас для работы с плани заданий
		/// </summary>
		private readonly JobScheduler scheduler = new JobScheduler(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null);

		private IpcRemotingServer remotingServer;
		private bool disposed;
		private bool isLoadDatabasesCalled;

		/// <summary>
		/// Список активных заданий для каждой базы Маркета.
		/// </summary>
		private readonly Dictionary<string, List<DatabaseWebMagazinJobs>> activeDbJobs = new Dictionary<string, List<DatabaseWebMagazinJobs>>();

		private readonly ManualResetEvent stopThreadEvent = new ManualResetEvent(false);
		private readonly Thread serviceThread;
		private readonly FtpManager ftpManager = new FtpManager();
		private readonly object syncDatabases = new object();

		/// <summary>
		/// Создаем сервис
		/// </summary>
		public WebMagazinService()
		{
			serviceThread = new Thread(ServiceThreadBody);
			serviceThread.Start();
		}

		/// <summary>
		/// Основная функция потока сервиса
		/// </summary>
		private void ServiceThreadBody()
		{
			Service.ServiceUtils.DebugBreak();

			try
			{
				StartWork();
			}
			catch (Exception ex)
			{
				Service.Log.WriteException(ex, "Ошибка запуска WebMagazinService");
			}
			stopThreadEvent.WaitOne();
			try
			{
				EndWork();
			}
			catch (Exception ex)
			{
				Service.Log.WriteException(ex, "Ошибка остановки WebMagazinService");
			}
		}

		private void StartWork()
		{
			FtpExchange = new FtpExchange(ftpManager);
			SmtpExchange = new SmtpExchange();

			try
			{
				using (Service.ServiceUtils.BeginUseMemory())
					LoadSyncJobs();//Загружаем задания
			}
			catch (Exception ex)
			{
				ServiceEventLog.Error("Не могу загрузить информацию об Веб магазинах", ex);
				Utils.ReportException(Service.Log, "Не могу загрузить информацию об Веб магазинах", ex);
			}
			//Создаем сервер удаленных вызовов для взоимодействия с библиотекой
			remotingServer = new IpcRemotingServer("GaldaTix.WebMagazinSync", "WebMagazinService", this);
		}

		/// <summary>
		/// Разрушает сервис
		/// </summary>
		~WebMagazinService()
		{
			DisposeCore();
		}

		/// <summary>
		/// Обработка обмена файлами по FTP.
		/// </summary>
		public static FtpExchange FtpExchange { get; private set; }

		public static SmtpExchange SmtpExchange { get; private set; }

		/// <summary>
		/// Освобождает занятые ресурсы.
		/// </summary>
		public void Dispose()
		{
			DisposeCore();
			GC.SuppressFinalize(this);
		}

		private void DisposeCore()
		{
			if (disposed)
				return;
			disposed = true;

			//Останавливаем поток обработки событий сервиса и ждем его завершения
			stopThreadEvent.Set();
			//Освобождаем занятые ресурсы
			if (serviceThread.Join(15000))
				stopThreadEvent.Close();
		}

		/// <summary>
		/// Завершаем работу сервиса
		/// </summary>
		private void EndWork()
		{
			using (ILog aTrace = Service.Log.BeginContext())
			{
				aTrace.WriteLine("WebMagazinService.DisposeCore:");
				aTrace.WriteLine("Завершаю задания.");
				try
				{
					foreach (var dbJobs in activeDbJobs.Values)
					{
						foreach (DatabaseWebMagazinJobs dbJob in dbJobs)
						{
							scheduler.Remove(dbJob.ExportJob);
							scheduler.Remove(dbJob.ImportJob);
							dbJob.Dispose();
						}
					}
					aTrace.WriteLine("Задания завершены.");
				}
				catch (Exception aEx)
				{
					aTrace.WriteException(aEx, "Ошибка завершения заданий.");
				}
				//Закрываем сервер
				try
				{
					if (remotingServer != null)
					{
						aTrace.WriteLine("Завершаю remoting server.");
						remotingServer.Dispose();
					}
					if (SmtpExchange != null)
					{
						aTrace.WriteLine("Завершаю smtp exchange.");
						SmtpExchange.Dispose();
					}
					if (FtpExchange != null)
					{
						aTrace.WriteLine("Завершаю ftp exchange.");
						FtpExchange.StopExchange();
					}
					aTrace.WriteLine("Завершаю ftp manger.");
					ftpManager.Dispose();
					aTrace.WriteLine("Завершаю scheduler.");
					scheduler.Dispose();
				}
				catch (Exception aEx2)
				{
					aTrace.WriteException(aEx2);
				}
			}
		}

		/// <summary>
		/// Инициализирует срок жизни экземпляра объекта.
		/// </summary>
		/// <returns>Объект ILease.</returns>
		[System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags = System.Security.Permissions.SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService()
		{
			return null;
		}

		/// <summary>
		/// Загружает информацию о Веб магазинах.
		/// </summary>
		private void LoadSyncJobs()
		{
			// Получаем все базы которые поддерживают синхронизацию Веб магазина.
			var dbs = LoadDatabases();
			string msg;

			var log = new System.Text.StringBuilder();

			using (ILog trace = Service.Log.BeginContext())
			{
				msg = "Загружаю список веб магазинов";
				trace.WriteLine(msg);

				log.AppendLine(msg);

				int magazinCount = 0;
				foreach (string dbName in dbs)
				{
					msg = "База: {0}";
					log.AppendFormat(msg, dbName).AppendLine();
					trace.WriteLine(msg, dbName);

					var databasesJobs = new List<DatabaseWebMagazinJobs>();
					foreach (WebMagazin webMagazin in GetActiveMagazinsForDb(dbName))
					{
						msg = "Веб магазин: {0}";
						log.AppendFormat(msg, webMagazin.Name).AppendLine();
						trace.WriteLine(msg, webMagazin.Name);
						if (ExsistsMagazinInJobs(dbName, webMagazin))
						{
							//Задание уже создано
							msg = "Уже загружен";
							log.AppendLine(msg);
							trace.WriteLine(msg);
							continue;
						}

						//Создаем новое задание
						var dbJob = new DatabaseWebMagazinJobs(scheduler, dbName, webMagazin);
						if (!dbJob.IsMarketUserValid)
						{
							msg = "Не правильный пользователь";
							log.AppendLine(msg);
							trace.WriteLine(msg);
							continue;
						}

						databasesJobs.Add(dbJob);
						scheduler.Add(dbJob.ImportJob);
						scheduler.Add(dbJob.ExportJob);
						magazinCount++;
					}

					if (databasesJobs.Count != 0)
					{
						List<DatabaseWebMagazinJobs> l;
						if (activeDbJobs.TryGetValue(dbName, out l))
							l.AddRange(databasesJobs);
						else
							activeDbJobs[dbName] = databasesJobs;
					}
				}

				//Записываем в лог обнаруженые задания
				msg = "Обнаружено {0} активных Веб магазинов";
				log.AppendFormat(msg, magazinCount);
				trace.WriteLine(msg, magazinCount);
			}

			ServiceEventLog.Information(log.ToString());
		}

		/// <summary>
		/// Проверяет есть ли уже в списке оджиданим обработки задание по обмену данными для данного Веб магазина Маркета.
		/// </summary>
		/// <param name="dbName">База данных Маркета</param>
		/// <param name="magazin">Веб магазин</param>
		/// <returns>True - если есть и false - нет.</returns>
		private bool ExsistsMagazinInJobs(string dbName, WebMagazin magazin)
		{
			List<DatabaseWebMagazinJobs> dbJobs;
			return activeDbJobs.TryGetValue(dbName, out dbJobs) && dbJobs.Exists(dbJob => dbJob.WebMagazin.Cod == magazin.Cod);
		}

		/// <summary>
		/// Получить все активные Веб магазины для опрделенной базы.
		/// </summary>
		private static IEnumerable<WebMagazin> GetActiveMagazinsForDb(string dbName)
		{
			try
			{
				using (SqlConnection connection = DbUtils.CreateServiceConnection(dbName))
				{
					connection.Open();
					IList<WebMagazin> Magazins = WebMagazin.SelectAllActive(connection);
					connection.Close();
					return Magazins;
				}
			}
			catch (Exception ex)
			{
				Utils.ReportException(Service.Log, string.Format("GetActiveTaskFromDb ({0})", dbName), ex);
			}
			return new List<WebMagazin>();
		}

		/// <summary>
		/// Загружаем все базы которые поддерживают синхронизацию Веб магазинов.
		/// </summary>
		/// <returns><see cref="IEnumerable{T}"/> <see cref="string"/></returns>
		private IEnumerable<string> LoadDatabases()
		{
			var result = new List<string>();
			foreach (string baseName in DbUtils.GetSqlDatabases())
				try
				{
					using (SqlConnection connection = DbUtils.CreateServiceConnection(baseName))
					{
						connection.Open();
						try
						{
							if (WebMagazin.IsWebMagazinSupported(connection))
								result.Add(baseName.ToLower());
							else
								Service.Log.WriteLine("База '{0}' не имеет поддержки веб магазинов", baseName);
						}
						finally
						{
							connection.Close();
						}
					}
				}
				catch (Exception ex)
				{
					string line = string.Format("Произошло исключение при проверки имеет ли база '{0}' поддержку Веб магазинов.", baseName);
					ServiceEventLog.Warrning(line, ex);
					Service.Log.WriteException(ex, line);
				}
			if (!isLoadDatabasesCalled)
			{
				isLoadDatabasesCalled = true;
				return result;
			}
			RemoveJobs(result);
			return result;
		}

		/// <summary>
		/// Временный метод исправляющий определение удаленных баз
		/// </summary>
		private void RemoveJobs(List<string> result)
		{
			var dbNames = new List<string>();
			var dbJobsToRemove = new List<DatabaseWebMagazinJobs>();
			foreach (string item in activeDbJobs.Keys)
			{
				if (!result.Exists(v => v == item))
				{
					dbNames.Add(item);
					List<DatabaseWebMagazinJobs> l;
					if (activeDbJobs.TryGetValue(item, out l))
						dbJobsToRemove.AddRange(l);
				}
			}
			foreach (string dbName in dbNames)
			{
				activeDbJobs.Remove(dbName);
			}
			foreach (string dbName in result)
			{
				List<DatabaseWebMagazinJobs> l;
				if (activeDbJobs.TryGetValue(dbName, out l))
				{
					var webMagazins = new List<WebMagazin>(GetActiveMagazinsForDb(dbName));
					foreach (DatabaseWebMagazinJobs dbJobs in new List<DatabaseWebMagazinJobs>(l))
					{
						if (!webMagazins.Exists(m => dbJobs.WebMagazin.Cod == m.Cod))
						{
							l.Remove(dbJobs);
							dbJobsToRemove.Add(dbJobs);
						}
					}
				}
			}
			foreach (DatabaseWebMagazinJobs dbJobs in dbJobsToRemove)
			{
				scheduler.Remove(dbJobs.ImportJob);
				scheduler.Remove(dbJobs.ExportJob);
				dbJobs.Dispose();
			}
		}

		#region IService Members

		/// <summary>
		/// Проверяем наличие на удаленом концке сервиса. Если сервис недоступен, то произойдет исключение.
		/// </summary>
		public bool Exists()
		{
			return true;
		}

		/// <summary>
		/// Возвращаем Веб магазин по его коду и имени базы Маркета.
		/// </summary>
		/// <param name="baseName">База Маркета.</param>
		/// <param name="codWebMagazin">Код Веб магазина.</param>
		/// <returns>Интерфейс Веб магазина.</returns>
		public IWebMagazin GetWebMagazin(string baseName, int codWebMagazin)
		{
			lock (syncDatabases)
			{
				baseName = baseName.ToLower();
				Service.Log.WriteLine("Удаленый вызов GetWebMagazin('{0}', {1})", baseName, codWebMagazin);
				IWebMagazin retval = null;
				try
				{
					retval = GetJobsForWebMagazin(baseName, codWebMagazin);
				}
				catch (Exception ex)
				{
					Service.Log.WriteException(ex, "Ошибка вызова GetWebMagazin('{0}', {1})", baseName, codWebMagazin);
				}
				return retval;
			}
		}

		/// <summary>
		/// Уведомляет об изменении настроек Веб магазина.
		/// </summary>
		/// <param name="baseName">База Маркета</param>
		/// <param name="codWebMagazin">Код Веб магазина</param>
		public void SettingsChange(string baseName, int codWebMagazin)
		{
			lock (syncDatabases)
			{
				baseName = baseName.ToLower();
				Service.Log.WriteLine("Удаленый вызов SettingsChange('{0}', {1})", baseName, codWebMagazin);
				try
				{
					//Удаляем задания
					DeleteCoreNoLock(baseName, codWebMagazin);
					LoadSyncJobs();
				}
				catch (Exception ex)
				{
					Service.Log.WriteException(ex, "Ошибка вызова SettingsChange('{0}', {1})", baseName, codWebMagazin);
				}
			}
		}

		/// <summary>
		/// Удаление Веб магазина из расписания.
		/// </summary>
		/// <param name="baseName">База Маркета.</param>
		/// <param name="codWebMagazin">Код Веб магазина.</param>
		public void Delete(string baseName, int codWebMagazin)
		{
			lock (syncDatabases)
			{
				baseName = baseName.ToLower();
				Service.Log.WriteLine("Удаленый вызов Delete('{0}', {1})", baseName, codWebMagazin);
				try
				{
					if (!DeleteCoreNoLock(baseName, codWebMagazin))
						Service.Log.WriteLine("WebMagazinService.Delete: Веб магазин {0} (Код) база Маркета '{1}' не обнаружен в службе!", codWebMagazin, baseName);
				}
				catch (Exception ex)
				{
					Service.Log.WriteException(ex, "Ошибка вызова Delete('{0}', {1})", baseName, codWebMagazin);
				}
			}
		}

		/// <summary>
		/// Удаляет Веб магазин из службы NoLock методы используются при блокировачном потоке.
		/// </summary>
		/// <param name="baseName">База Маркета.</param>
		/// <param name="codWebMagazin">Код Веб магазина.</param>
		private bool DeleteCoreNoLock(string baseName, int codWebMagazin)
		{
			DatabaseWebMagazinJobs dbJobs = GetJobsForWebMagazin(baseName, codWebMagazin);
			if (dbJobs == null)
				return false;
			List<DatabaseWebMagazinJobs> l = activeDbJobs[baseName];
			dbJobs.ImportJob.Frozen = true;
			dbJobs.ExportJob.Frozen = true;
			scheduler.Remove(dbJobs.ImportJob);
			scheduler.Remove(dbJobs.ExportJob);
			l.Remove(dbJobs);
			dbJobs.Dispose();

			FtpExchange.RemoveJobs(baseName, codWebMagazin);
			SmtpExchange.Stop(baseName, codWebMagazin);

			if (l.Count == 0)
				activeDbJobs.Remove(baseName);
			return true;
		}

		/// <summary>
		/// Возвращаем задание по базе и коду Веб магазина.
		/// </summary>
		/// <param name="baseName">База Маркета.</param>
		/// <param name="codWebMagazin">Код Веб магазина.</param>
		/// <returns>Job для обмена данных Веб магазина.</returns>
		private DatabaseWebMagazinJobs GetJobsForWebMagazin(string baseName, int codWebMagazin)
		{
			lock (syncDatabases)
			{
				List<DatabaseWebMagazinJobs> l;
				return activeDbJobs.TryGetValue(baseName, out l) ? l.Find(dbJobs => dbJobs.WebMagazin.Cod == codWebMagazin) : null;
			}
		}

		#endregion
	}
}
