/*
 * Groups the full-export, rest-export and import jobs of one database, all sharing one settings
 * object and one market user, and lets remoting clients force an export or import. The constructor
 * resolves the user before creating the jobs, so each job receives whatever MarketUser that step
 * produced, and the caller decides from IsUserValid whether to keep the group.
 */
using System;
using System.Collections.Generic;
using GaldaTix.Remoting.ChicagoExchange;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.ChicagoExchange;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.Threading;

namespace GaldaTix.ChicagoExchange {
	// Описывает задания для баз данных
	internal sealed class DatabaseJobs: MarshalByRefObject, IChicagoExchangeJob {
		private readonly JobScheduler jobScheduler;
		public DatabaseJobs(JobScheduler jobScheduler, string baseName, ChicagoExchangeInfo exchangeInfo) {
			this.jobScheduler = jobScheduler;
			BaseName = baseName;
			ExchangeInfo = exchangeInfo;

			// Заполняем юзера
			ValidateUser();

			// Создаем экспорт
			ExportJob = ChicagoExchangeJob.CreateFullExportJob(baseName, MarketUser, exchangeInfo);
			// Создаем экспорт остатков
			ExportRestJob = ChicagoExchangeJob.CreateRestExportJob(baseName, MarketUser, exchangeInfo);
			// Создаем импорт
			ImportJob = ChicagoExchangeJob.CreateImportJob(baseName, MarketUser, exchangeInfo);
		}

		#region Properties
		public string BaseName { get; private set; }
		public ChicagoExchangeInfo ExchangeInfo { get; private set; }
		// Является ли задание валидным
		public bool IsUserValid { get; private set; }
		public MarketUser MarketUser { get; private set; }
		#endregion Properties

		#region Jobs
		public ChicagoExchangeJob ExportJob { get; private set; }
		public ChicagoExchangeJob ExportRestJob { get; private set; }
		public ChicagoExchangeJob ImportJob { get; private set; }
		/// <summary>
		/// Builds a new array on each read, always in the order export, rest export, import.
		/// </summary>
		public IEnumerable<ChicagoExchangeJob> AllJobs {
			get { return new[] {ExportJob, ExportRestJob, ImportJob}; }
		}
		#endregion Jobs

		/// <summary>
		/// IsUserValid becomes true only when FromMarket returns without throwing. Called from the
		/// constructor, MarketUser is still null if it throws, so the not-found message is the one
		/// logged.
		/// </summary>
		private void ValidateUser() {
			try {
				MarketUser = MarketUser.FromMarket(BaseName, ExchangeInfo.IdMarketUser, ExchangeInfo.UserKey);
				IsUserValid = true;
			}
			catch (Exception e) {
				if (MarketUser == null)
					Service.Log.WriteException(e, "Пользователь с кодом '{0}' не найден в базе '{1}'", ExchangeInfo.IdMarketUser, BaseName);
				else
					Service.Log.WriteException(e, "Ошибка входа пользователя '{0}'", MarketUser.Name);
			}
		}

		#region IChicagoExchangeJob Members
		public bool ForceExport(bool restExport) {
			Service.Log.WriteLine("Удаленный вызов ForceExport(), база '{0}'", BaseName);
			try {
				var job = restExport ? ExportRestJob : ExportJob;
				// Waits up to ten minutes and returns true only for a Successful result; any other
				// result or an exception gives false.
				return jobScheduler.ForceExecute(job, null, TimeSpan.FromMinutes(10)) == JobForceResult.Successful;
			}
			catch (Exception e) {
				Service.Log.WriteException(e, "Ошибка вызова ForceExport");
			}
			return false;
		}

		public bool ForceImport() {
			Service.Log.WriteLine("Удаленный вызов ForceImport(), база '{0}'", BaseName);
			try {
				var job = ImportJob;
				return jobScheduler.ForceExecute(job, null, TimeSpan.FromMinutes(10)) == JobForceResult.Successful;
			}
			catch (Exception e) {
				Service.Log.WriteException(e, "Ошибка вызова ForceImport");
			}
			return false;
		}
		#endregion // IChicagoExchangeJob Members
	}
}
