/*
 * Groups the exchange jobs built from one exchange schema for one database, and lets remote
 * callers force a single job to run now. The constructor first checks the schema's market user by
 * loading it and logging it on as a Windows service account. It then builds one job per schedule.
 * Any failure on that path leaves IsMarketUserValid false and the job list null. The service adds
 * a set's jobs to the shared scheduler only when the set is valid.
 */
using System;
using System.Collections.Generic;
using System.Security.Principal;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.MarketExchange;
using GaldaTix.Utils.Security;
using GaldaTix.Utils.Threading;

namespace GaldaTix.MarketExchange {
	internal sealed class MarketExchangeJobSet : MarshalByRefObject, Remoting.MarketExchange.IMarketExchange {
		#region Fields

		private bool _disposed;
		private readonly bool _isMarketUserValid;
		private readonly JobScheduler _scheduler;
		private readonly string _baseName;
		private readonly MarketExchangeSchema _exchangeSchema;
		private readonly List<MarketExchangeJob> _exchangeJobs;

		#endregion

		#region Constructors

		public MarketExchangeJobSet(JobScheduler scheduler, string baseName, MarketExchangeSchema exchangeSchema) {
			_scheduler = scheduler;
			_baseName = baseName;
			_exchangeSchema = exchangeSchema;

			MarketUser marketUser = null;
			try {
				marketUser = MarketUser.FromMarket(_baseName, exchangeSchema.MarketUserId, exchangeSchema.MarketUserPassword);
				// Impersonation is entered and undone at once; the logon and impersonation serve
				// only to prove that the credentials work.
				using (WindowsIdentity winIdentity = SecUtils.LogonUser(marketUser.Name, Environment.UserDomainName, marketUser.Password, LogonType.Service))
				using (WindowsImpersonationContext winImpersonationContext = winIdentity.Impersonate()) {
					winImpersonationContext.Undo();
				}

				// The job list is created only after the credential check passes, so AllJobs is
				// null on an invalid set.
				_exchangeJobs = new List<MarketExchangeJob>();
				foreach (var exchangeSchedule in exchangeSchema.Schedules) {
					_exchangeJobs.Add(MarketExchangeJob.CreateJob(_baseName, exchangeSchema, exchangeSchedule));
				}

				_isMarketUserValid = true;
			} catch (Exception ex) {
				// marketUser is still null only when the lookup itself failed, which separates an
				// unknown user from a failed logon or job build.
				if (marketUser == null) {
					Service.Log.WriteException(ex, "Пользователь с кодом '{0}' не найден в базе '{1}'", exchangeSchema.MarketUserId, _baseName);
				} else {
					Service.Log.WriteException(ex, "[{1}] Ошибка входа пользователя '{0}'", marketUser.Name, _baseName);
				}
			}
		}

		~MarketExchangeJobSet() {
			DisposeCore();
		}

		#endregion

		#region Properties

		public bool IsMarketUserValid {
			get { return _isMarketUserValid; }
		}

		public MarketExchangeSchema ExchangeSchema {
			get { return _exchangeSchema; }
		}

		public IEnumerable<MarketExchangeJob> AllJobs {
			get { return _exchangeJobs; }
		}

		public string BaseName {
			get { return _baseName; }
		}

		#endregion

		#region Methods

		/// <summary>
		/// Only the first job matching both the direction and the schedule id is forced, and no
		/// match does nothing. Both force methods walk _exchangeJobs, which exists only on a valid
		/// set.
		/// </summary>
		public void ForceExport(int exportScheduleId) {
			foreach (var job in _exchangeJobs) {
				if (!job.IsImport && job.ExchangeScheduleId == exportScheduleId) {
					_scheduler.ForceExecute(job, null);
					return;
				}
			}
		}

		public void ForceImport(int importScheduleId) {
			foreach (var job in _exchangeJobs) {
				if (job.IsImport && job.ExchangeScheduleId == importScheduleId) {
					_scheduler.ForceExecute(job, null);
					return;
				}
			}
		}

		#endregion

		#region IDisposable Members

		public void Dispose() {
			DisposeCore();
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// This only sets the flag, so repeated calls from Dispose and the finalizer do nothing
		/// further.
		/// </summary>
		private void DisposeCore() {
			if (_disposed) {
				return;
			}

			_disposed = true;
		}

		#endregion
	}
}
