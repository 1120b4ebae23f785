/*
 * Groups the three exchange jobs of one database (full export, rest export and import) and exposes
 * them to remote callers so they can be run on demand. The constructor checks the market user
 * first, because all three jobs are built with that user. The jobs are created even when that
 * check fails, and IsUserValid tells the caller whether to keep them. Forced runs go through the
 * shared JobScheduler passed in.
 */
using System;
using System.Collections.Generic;

using GaldaTix.Utils;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.Threading;
using GaldaTix.Remoting.PdaExchange;

namespace GaldaTix.PdaExchange
{
    internal sealed class DatabaseJobs : MarshalByRefObject, IPdaExchangeJob
    {
        private readonly JobScheduler jobScheduler;

        public DatabaseJobs(JobScheduler jobScheduler, String baseName, PdaExchangeInfo exchangeInfo)
        {
            this.jobScheduler = jobScheduler;

            BaseName = baseName;
            ExchangeInfo = exchangeInfo;

            // ValidateUser must run before the jobs are created, since it sets MarketUser. When it
            // fails, MarketUser keeps its null value.
            ValidateUser();

            ExportJob = PdaExchangeJob.CreateFullExportJob(baseName, MarketUser, exchangeInfo);
            ExportRestJob = PdaExchangeJob.CreateRestExportJob(baseName, MarketUser, exchangeInfo);
            ImportJob = PdaExchangeJob.CreateImportJob(baseName, MarketUser, exchangeInfo);
        }

        public String BaseName { get; private set; }

        public PdaExchangeInfo ExchangeInfo { get; private set; }

        public Boolean IsUserValid { get; private set; }

        public MarketUser MarketUser { get; private set; }

        public PdaExchangeJob ExportJob { get; private set; }

        public PdaExchangeJob ExportRestJob { get; private set; }

        public PdaExchangeJob ImportJob { get; private set; }

        /// <summary>
        /// Builds a new array on each call, always in the order full export, rest export, import.
        /// </summary>
        public IEnumerable<PdaExchangeJob> AllJobs { get { return new[] { ExportJob, ExportRestJob, ImportJob }; } }

        private void ValidateUser()
        {
            //валидация пользователя
            try
            {
                MarketUser = MarketUser.FromMarket(BaseName, ExchangeInfo.IdMarketUser, ExchangeInfo.UserKey);
                IsUserValid = true;
            }
            catch (Exception e)
            {
                // MarketUser is still null when FromMarket threw, so that case is logged as user
                // not found. Otherwise a login error is logged with the user's name.
                if (MarketUser == null)
                    Service.Log.WriteException(e, "Пользователь с кодом '{0}' не найден в базе '{1}'", ExchangeInfo.IdMarketUser, BaseName);
                else
                    Service.Log.WriteException(e, "Ошибка входа пользователя '{0}'", MarketUser.Name);
            }
        }

        public Boolean ForceExport(Boolean restExport)
        {
            Service.Log.WriteLine("Удаленный вызов ForceExport('{0}'), база '{1}'", restExport, BaseName);
            try
            {
                var job = restExport ? ExportRestJob : ExportJob;
                // Waits up to ten minutes for the forced run and returns true only for
                // JobForceResult.Successful. Any exception is logged and turns into false.
                return jobScheduler.ForceExecute(job, null, TimeSpan.FromMinutes(10)) == JobForceResult.Successful;
            }
            catch (Exception e)
            {
                Service.Log.WriteException(e, "Ошибка вызова ForceExport");
            }
            return false;
        }

        public Boolean ForceImport()
        {
            Service.Log.WriteLine("Удаленный вызов ForceImport(), база '{0}'", BaseName);
            try
            {
                var job = ImportJob;
                return jobScheduler.ForceExecute(job, null, TimeSpan.FromMinutes(10)) == JobForceResult.Successful;
            }
            catch (Exception e)
            {
                Service.Log.WriteException(e, "Ошибка вызова ForceImport");
            }
            return false;
        }
    }
}
