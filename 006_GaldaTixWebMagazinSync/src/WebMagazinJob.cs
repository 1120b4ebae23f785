/*
 * Runs one exchange type, import or export, for one web shop on one market database, on a
 * schedule. InitNextExecuteTime must build the schedule iterator before NextExecuteTime is read or
 * updated. Execute borrows a market SQL connection, creates the matching worker, runs it and
 * returns the connection. After a run, UpdateNextExecuteTime saves the time just used to the
 * service database and moves the iterator past the current time. Force parameters are kept for
 * every call but reach the worker only on a forced run.
 */
using System;
using System.Data.SqlClient;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Threading;
using GaldaTix.WebMagazinSync.Export;
using GaldaTix.WebMagazinSync.Import;

namespace GaldaTix.WebMagazinSync
{
	/// <summary>
	/// Работа на одном маркете с одним типом обмена.
	/// </summary>
	internal sealed class WebMagazinJob : Job
	{
		private readonly WmJobType jobType;
		private readonly WebMagazin webMagazin;
		private readonly MarketConnection marketConnection;
		private readonly DebugLog debugLog;
		/// <summary>
		/// This is assigned only in InitNextExecuteTime. It stays null until then, and also for a
		/// job type that is neither Import nor Export.
		/// </summary>
		private ScheduleIterator scheduleIterator;
		private object forceParams; // входные параметры для принудительного выполнения


		/// <summary>
		/// Инициализация новой задачи работы с магазином.
		/// </summary>
		public WebMagazinJob(WmJobType jobType, WebMagazin webMagazin, MarketConnection marketConnection)
			: base(Service.ServiceUtils.IsAdvancedLogging ? Service.Log : Log.Null)
		{
			this.jobType = jobType;
			this.webMagazin = webMagazin;
			this.marketConnection = marketConnection;
			// MessageHeader reads webMagazin and marketConnection, so those fields must be
			// assigned before this line.
			debugLog = new DebugLog(MessageHeader, Service.Log);
		}


		/// <summary>
		/// Возвращает время следующего выполнения задачи по UTC.
		/// </summary>
		public override DateTime NextExecuteTime
		{
			// This depends on InitNextExecuteTime having already run.
			get { return scheduleIterator.Current; }
		}


		/// <summary>
		/// Устанавливает входные параметры.
		/// </summary>
		protected override void SetForceParams(object @params)
		{
			// The value is stored on every call. CreateWorker passes it on only when IsForced is
			// set and passes null otherwise.
			forceParams = @params;
		}


		/// <summary>
		/// Возвращает строковое представление задачи.
		/// </summary>
		private string JobTypeString
		{
			get
			{
				// For an unknown job type the header shows an empty exchange type.
				switch ( jobType )
				{
					case WmJobType.Import: return "Импорт";
					case WmJobType.Export: return "Экспорт";
					default: return string.Empty;
				}
			}
		}


		/// <summary>
		/// Возвращает заголовок сообщений.
		/// </summary>
		private string MessageHeader
		{
			get
			{
				// For example: Веб магазин 'Shop', база 'Base', тип обмена 'Импорт'.
				return string.Format("Веб магазин '{0}', база '{1}', тип обмена '{2}'",
				                     webMagazin.Name, marketConnection.BaseName, JobTypeString);
			}
		}


		/// <summary>
		/// Выполняет задачу.
		/// </summary>
		protected override void Execute()
		{
			//Открываем соединения
			SqlConnection marketConnection = this.marketConnection.BeginUseConnection(-1);
			// If no connection is obtained, the job logs and returns. EndUseConnection is not
			// called, because the try block is never entered.
			if ( marketConnection == null )
			{
				Service.Log.WriteLine("{0}: Не могу получить соединение с базой Маркета.", MessageHeader);
				return;
			}

			try
			{
				// Worker creation sits inside this scope and the try block, so errors from the
				// import worker's FTP download are caught here too.
				using ( Service.ServiceUtils.BeginUseMemory() )
				{
					// Disposing the worker logs the duration and end marker and releases its MySQL
					// connection controller.
					using ( Worker worker = CreateWorker(marketConnection) )
					{
						worker.DoWork();
					}
				}
			}
			catch ( Exception e )
			{
				// Errors are logged to both the trace log and the event log and are not rethrown.
				Service.Log.WriteException(e, MessageHeader);
				ServiceEventLog.Error(MessageHeader, e);
			}
			finally
			{
				// The borrowed connection is returned on both success and failure.
				this.marketConnection.EndUseConnection(marketConnection);
			}
		}


		/// <summary>
		/// Создать рабочий класс.
		/// </summary>
		/// <param name="sqlConnection">Соединение с Маркет.</param>
		/// <returns>Рабочий класс.</returns>
		private Worker CreateWorker(SqlConnection sqlConnection)
		{
			Worker worker = null;
			// A job type with no case here leaves worker null.
			switch ( jobType )
			{
				case WmJobType.Import:
					worker = new ImportWorker(sqlConnection, webMagazin, this.marketConnection.BaseName, JobTypeString, debugLog);
					break;
				case WmJobType.Export:
					worker = new ExportWorker(sqlConnection, webMagazin, this.marketConnection.BaseName, JobTypeString, debugLog);
					break;
			}
			// параметры принудительного выполнения - только для него, не для работы по расписанию
			worker.SetForceParams(IsForced ? forceParams : null);
			return worker;
		}


		/// <summary>
		/// Обновить время выполнения.
		/// </summary>
		/// <param name="utcNow">Текущее время по UTC</param>
		protected override void UpdateNextExecuteTime(DateTime utcNow)
		{
			using ( ILog log = Service.Log.BeginContext() )
			{
				log.WriteLine("UpdateNextExecuteTime");

				log.WriteLine("Обновление последнего времени выполнения");
				// This runs before the iterator advances, so it stores the time of the run that
				// just finished.
				UpdateLastExecuteTime();

				log.WriteLine("Цикл корекции следующего времени выполнения, now: {0}(UTC:{1})", utcNow.ToLocalTime(), utcNow);
				int iterationCounter = 0;
				// The loop advances until Current is at or after now. For an hourly schedule with
				// Current at 10:00 and now at 12:30, it steps to 11:00, 12:00 and 13:00, giving a
				// counter of 3. If Current is already later than now, the counter is 0.
				while ( scheduleIterator.Current < utcNow )
				{
					scheduleIterator.Next();
					iterationCounter++;
				}
				log.WriteLine("Счётчик цикла: {0}", iterationCounter);

				log.WriteLine("{0}: Следующее время выполнения {1} (UTC {2})", MessageHeader, NextExecuteTime.ToLocalTime(), NextExecuteTime);
			}
		}


		/// <summary>
		/// Обновить предыдущее время выполнения.
		/// </summary>
		private void UpdateLastExecuteTime()
		{
			try
			{
				// This uses a separate service connection for the same base name, opened and
				// disposed here, not the connection borrowed in Execute.
				using ( SqlConnection sqlConn = DbUtils.CreateServiceConnection(marketConnection.BaseName) )
				{
					sqlConn.Open();
					switch ( jobType )
					{
						case WmJobType.Import:
							WebMagazin.UpdateImportLastTime(sqlConn, webMagazin.Cod, NextExecuteTime);
							break;
						case WmJobType.Export:
							WebMagazin.UpdateExportLastTime(sqlConn, webMagazin.Cod, NextExecuteTime);
							break;
					}
				}
			}
			catch ( Exception e )
			{
				// The error is logged and swallowed, so the schedule still advances when the
				// database update fails.
				var msgText = string.Format("{0}: Ошибка обновления последнего времени", MessageHeader);
				ServiceEventLog.Error(msgText, e);
				Service.Log.WriteException(e, msgText);
			}
		}


		/// <summary>
		/// Инициализация времени выполнения задачи.
		/// </summary>
		/// <param name="utcNow">Текущее время по UTC</param>
		protected override void InitNextExecuteTime(DateTime utcNow)
		{
			// The iterator starts from utcNow using the schedule that matches the job type.
			switch ( jobType )
			{
				case WmJobType.Import:
					scheduleIterator = new ScheduleIterator(webMagazin.ImportSchedule, utcNow);
					break;
				case WmJobType.Export:
					scheduleIterator = new ScheduleIterator(webMagazin.ExportSchedule, utcNow);
					break;
			}
		}
	}
}
