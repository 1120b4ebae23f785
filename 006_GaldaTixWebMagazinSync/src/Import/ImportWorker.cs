/*
 * Imports data for one web shop against one market database. Constructing the worker downloads FTP
 * files first. DoWork then builds a shared context from the base class's log and connections,
 * imports documents from the active-client source and then clients. Any failure is logged, and a
 * summary with counts is written in every case.
 */
using System;
using System.Text;
using GaldaTix.Utils;
using System.Data.SqlClient;
using GaldaTix.Utils.Logging;

namespace GaldaTix.WebMagazinSync.Import
{
	/// <summary>
	/// Импортер.
	/// </summary>
	public sealed class ImportWorker : Worker
	{
		/// <summary>
		/// The base class writes this separator to the log at the worker's start and again when it
		/// is disposed.
		/// </summary>
		private const string LogPrefixStartStop = "<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<";


		/// <summary>
		/// Импортер на определённом маркете.
		/// </summary>
		/// <param name="marketConnection">Соединение с маркетом.</param>
		/// <param name="webMagazin">Интересующий магазин.</param>
		/// <param name="marketBaseName">Имя базы "Маркета".</param>
		/// <param name="workerName">Название импортера.</param>
		/// <param name="debugLog">Журнал диагностической информации.</param>
		public ImportWorker(SqlConnection marketConnection, WebMagazin webMagazin, string marketBaseName, string workerName,
		                    DebugLog debugLog)
			: base(marketConnection, webMagazin, marketBaseName, workerName, debugLog, LogPrefixStartStop)
		{
            // This runs in the constructor, so the download happens when the job creates the
            // worker, before DoWork is called.
            WebMagazinService.FtpExchange.DownloadFiles(MarketBaseName, WebMagazin);
		}


		/// <summary>
		/// Выполняет импорт.
		/// </summary>
		public override void DoWork()
		{
			bool error = false;
			// This is created outside the try block so the finally block can still report counts
			// after a failure. The counts then cover only the work done before the exception.
			var info = new ImportDocumentInfo();

			try
			{
				var ctx = new WorkerContext(Log, MarketBaseName, MarketConnection, MySqlConnection, WebMagazin);
				DocumentActions.DoWork(ctx, info, DocumentSource.ActiveClient);

				// Client import runs only if document import did not throw.
				ClientActions.DoWork(ctx);
			}
			catch ( Exception e )
			{
				// Setting this flag makes the summary read "Импорт выполнен с ошибкой." instead of
				// "Импорт выполнен.".
				error = true;
				Log.WriteException(e, "Ошибка импорта");
				ServiceEventLog.Error(string.Format("Ошибка импорта, база '{0}', веб магазин '{1}'",
				                                    MarketBaseName, WebMagazin.Name), e);
			}
			finally
			{
				// These statistics are logged on both success and failure.
				Log.WriteLine("Всего документов: {0}", info.StatDocAll);
				Log.WriteLine("Импортировано документов: {0}", info.StatDocImported);

                var messageBuilder = new StringBuilder();
                messageBuilder.AppendFormat("База '{0}', веб магазин '{1}'.", MarketBaseName, WebMagazin.Name).AppendLine();
                messageBuilder.AppendFormat("Импорт выполнен{0}.", error ? " с ошибкой" : string.Empty).AppendLine();
                messageBuilder.AppendFormat("Всего документов: {0}", info.StatDocAll).AppendLine();
                messageBuilder.AppendFormat("Импортировано документов: {0}", info.StatDocImported).AppendLine();
                ServiceEventLog.Information(messageBuilder.ToString());
			}
		}
	}
}
