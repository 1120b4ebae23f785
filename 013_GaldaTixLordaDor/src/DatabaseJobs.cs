/*
 * Groups the three scheduled jobs of one database (full export, rest export and import) and
 * exposes them through remoting so a client can run one on demand. The constructor first resolves
 * the market user from the database, then builds all three jobs with that user and the same
 * exchange settings. The JobScheduler is passed in rather than created here, so the forced runs go
 * through the same scheduler that runs the jobs on their schedule.
 */
using System;
using System.Security.Permissions;
using GaldaTix.Remoting.LordaDor;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Market;
using GaldaTix.Utils.LordaDor;
using GaldaTix.Utils.Threading;
using System.Collections.Generic;

namespace GaldaTix.LordaDor {
    sealed class DatabaseJobs: MarshalByRefObject, ILordaDorJob {
        readonly JobScheduler _jobScheduler;

        /// <summary>
        /// ValidateUser must run before the jobs are built because each job receives MarketUser; if
        /// validation fails the jobs are still created, with MarketUser left null.
        /// </summary>
        public DatabaseJobs(JobScheduler jobScheduler, string baseName, LordaDorInfo exchangeInfo) {
            _jobScheduler = jobScheduler;
            BaseName = baseName;
            ExchangeInfo = exchangeInfo;
            ValidateUser();
            ExportJob = LordaDorJob.CreateFullExportJob(baseName, MarketUser, exchangeInfo);
            ExportRestJob = LordaDorJob.CreateRestExportJob(baseName, MarketUser, exchangeInfo);
            ImportJob = LordaDorJob.CreateImportJob(baseName, MarketUser, exchangeInfo);
        }
        public string BaseName { get; private set; }
        public LordaDorInfo ExchangeInfo { get; private set; }
        public bool IsUserValid { get; private set; }
        public MarketUser MarketUser { get; private set; }
        public LordaDorJob ExportJob { get; private set; }
        public LordaDorJob ExportRestJob { get; private set; }
        public LordaDorJob ImportJob { get; private set; }
        /// <summary>
        /// A new array is built on every read, always in the order full export, rest export,
        /// import.
        /// </summary>
        public IEnumerable<LordaDorJob> AllJobs {
            get { return new[] {ExportJob, ExportRestJob, ImportJob}; }
        }
        /// <summary>
        /// Any exception leaves IsUserValid false, and the caller uses that flag to skip the
        /// database. While MarketUser is still null the lookup itself failed, so the log names the
        /// user code and the database.
        /// </summary>
        private void ValidateUser() {
            try {
                MarketUser = MarketUser.FromMarket(BaseName, ExchangeInfo.IdMarketUser, ExchangeInfo.UserKey);
                IsUserValid = true;
            } catch (Exception exception) {
                if (MarketUser == null)
                    Service.Log.WriteException(exception, "Пользователь с кодом '{0}' не найден в базе '{1}'",
                                               ExchangeInfo.IdMarketUser, BaseName);
                else
                    Service.Log.WriteException(exception, "Ошибка входа пользователя '{0}'", MarketUser.Name);
            }
        }
        /// <summary>
        /// Picks the rest-export job when restExport is true and otherwise the full export. It
        /// returns true only when the scheduler reports JobForceResult.Successful within the
        /// ten-minute timeout; an exception is logged and also yields false.
        /// </summary>
        public bool ForceExport(bool restExport) {
            Service.Log.WriteLine("Удаленный вызов ForceExport(), база '{0}'", BaseName);
            try {
                var chicagoExchangeJob = restExport ? ExportRestJob : ExportJob;
                return _jobScheduler.ForceExecute(chicagoExchangeJob, null, TimeSpan.FromMinutes(10)) == JobForceResult.Successful;
            } catch (Exception exception) {
                Service.Log.WriteException(exception, "Ошибка вызова ForceExport");
            }
            return false;
        }

        /// <summary>
        /// Same flow as ForceExport, applied to the import job.
        /// </summary>
        public bool ForceImport() {
            Service.Log.WriteLine("Удаленный вызов ForceImport(), база '{0}'", BaseName);
            try {
                var chicagoExchangeJob = ImportJob;
                return _jobScheduler.ForceExecute(chicagoExchangeJob, null, TimeSpan.FromMinutes(10)) == JobForceResult.Successful;
            } catch (Exception exception) {
                Service.Log.WriteException(exception, "Ошибка вызова ForceImport");
            }
            return false;
        }
    }
}
