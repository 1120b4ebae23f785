/*
 * Holds, for one database and one web shop, the import and export jobs that a JobScheduler runs,
 * each job with its own MarketConnection. The constructor loads the market user, logs that user
 * on, builds both connections and both jobs, and starts the SMTP exchange. Any exception during
 * these steps is logged and leaves IsMarketUserValid false, with the connections and jobs unset.
 * ForceImport and ForceExport ask the scheduler to run a job immediately, and Dispose or the
 * finalizer releases the connections and stops the SMTP exchange.
 */
using System;
using System.Security.Principal;
using GaldaTix.Remoting.WebMagazinSync;
using GaldaTix.Utils;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.Security;
using GaldaTix.Utils.Threading;

namespace GaldaTix.WebMagazinSync
{
	internal sealed class DatabaseWebMagazinJobs : MarshalByRefObject, IWebMagazin, IDisposable
	{
		#region Поля

		private bool disposed;
		private readonly bool isMarketUserValid;
		private readonly JobScheduler scheduler;
		private readonly string baseName;
		private readonly WebMagazin webMagazin;
		private readonly MarketConnection importMarketConnection;
		private readonly MarketConnection exportMarketConnection;
		private readonly WebMagazinJob importJob;
		private readonly WebMagazinJob exportJob;

		#endregion

		public DatabaseWebMagazinJobs(JobScheduler scheduler, string baseName, WebMagazin webMagazin)
		{
			this.scheduler = scheduler;
			this.baseName = baseName;
			this.webMagazin = webMagazin;

            MarketUser marketUser = null;
		    try
		    {
                marketUser = MarketUser.FromMarket(this.baseName, webMagazin.CodMarketUser, webMagazin.UserKey);

		        // The impersonation is undone immediately, so this block only serves to log the
		        // user on; if that step throws, the catch reports a login error for this user.
		        using (WindowsIdentity ident = SecUtils.LogonUser(marketUser.Name, Environment.UserDomainName, marketUser.Password, LogonType.Service)) 
                { 
                    using (WindowsImpersonationContext ctx = ident.Impersonate())
                    {
                        ctx.Undo();
                    }
                }

                importMarketConnection = new MarketConnection(baseName, webMagazin.Name, marketUser);
                exportMarketConnection = new MarketConnection(baseName, webMagazin.Name, marketUser);

                importJob = new WebMagazinJob(WmJobType.Import, this.webMagazin, importMarketConnection);
                exportJob = new WebMagazinJob(WmJobType.Export, this.webMagazin, exportMarketConnection);

                WebMagazinService.SmtpExchange.Start(this.baseName, this.webMagazin);

                isMarketUserValid = true;
		    }
		    catch(Exception e)
		    {
                // marketUser is still null only when FromMarket itself failed, which tells a
                // missing user apart from a failed logon or a later step.
                if(marketUser == null)
                    Service.Log.WriteException(e, "Пользователь с кодом '{0}' не найден в базе '{1}'", webMagazin.CodMarketUser, BaseName);
                else
                    Service.Log.WriteException(e, "Ошибка входа пользователя '{0}'", marketUser.Name);
		    }
		}

		~DatabaseWebMagazinJobs()
		{
			DisposeCore();
		}

		public bool IsMarketUserValid
		{
			get { return isMarketUserValid; }
		}

		public WebMagazin WebMagazin
		{
			get { return webMagazin; }
		}

		public WebMagazinJob ImportJob
		{
			get { return importJob; }
		}

		public WebMagazinJob ExportJob
		{
			get { return exportJob; }
		}

		public System.Collections.Generic.IEnumerable<WebMagazinJob> AllJobs
		{
			// Builds a new array on every call; both entries are null when the constructor failed.
			get { return new[] {importJob, exportJob}; }
		}

		public string BaseName
		{
			get { return baseName; }
		}

		public void ForceExport(Boolean allImages, Boolean resetDocuments)
		{
			scheduler.ForceExecute(exportJob, new ForceExportParams(allImages, resetDocuments));
		}

		public void ForceImport()
		{
			scheduler.ForceExecute(importJob, null);
		}

		#region Члены IDisposable

		public void Dispose()
		{
			DisposeCore();
			// Stops the finalizer from calling DisposeCore again after an explicit Dispose.
			GC.SuppressFinalize(this);
		}

		#endregion

		/// <summary>
		/// The disposed flag makes repeated calls do nothing, and the null checks cover a
		/// constructor that failed before creating the connections.
		/// </summary>
		private void DisposeCore()
		{
			if (disposed)
				return;

			if(importMarketConnection != null) 
                importMarketConnection.Dispose();
			if(exportMarketConnection != null) 
                exportMarketConnection.Dispose();
            WebMagazinService.SmtpExchange.Stop(baseName, webMagazin.Cod);
			disposed = true;
		}
	}
}
