/*
 * Runs the exchange for every suitable database on the SQL server and answers remote calls over
 * IPC. On construction it lists the databases that support the exchange and builds a DatabaseJobs
 * for each active base with a valid user. It registers their jobs with one shared JobScheduler and
 * keeps them in activeJobs under the lowercased base name. Remote callers can fetch a base's jobs,
 * drop a base, or ask for a reload after its settings change. Those changes, and disposal, go
 * through syncActiveJobs.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Security.Permissions;
using System.Text;
using GaldaTix.Utils.Threading;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Remoting;
using GaldaTix.Remoting.PdaExchange;

namespace GaldaTix.PdaExchange
{
    internal sealed class PdaExchangeService : MarshalByRefObject, IService
    {
        #region Конструкторы

        /// <summary>
        /// Loading errors are logged and do not stop the IPC server from starting. If the server
        /// itself fails, remotingServer stays null, which DisposeCore allows for.
        /// </summary>
        public PdaExchangeService()
        {
            Service.ServiceUtils.DebugBreak();
            
            try
            {
                using (Service.ServiceUtils.BeginUseMemory())
                {
                    try
                    {
                        LoadPdaExchangeJobs();
                    }
                    catch (Exception e)
                    {
                        Service.Log.WriteException(e, "Ошибка загрузки заданий для 'Обмена с КПК'");
                    }
                }

                remotingServer = new IpcRemotingServer("GaldaTix.PdaExchange", "PdaExchangeService", this);
            }
            catch (Exception e)
            {
                Service.Log.WriteException(e, "Ошибка запуска PdaExchangeService");
            }
        }

        #endregion

        #region Поля

        private Boolean disposed;
        private readonly IpcRemotingServer remotingServer;
        private readonly Object syncActiveJobs = new Object();
        /// <summary>
        /// Keys are always lowercased base names, so lookups ignore case.
        /// </summary>
        private readonly Dictionary<String, DatabaseJobs> activeJobs = new Dictionary<String, DatabaseJobs>();
        private readonly JobScheduler scheduler = new JobScheduler(Service.ServiceUtils.IsAdvancedLogging ? Service.Log :Log.Null);

        #endregion

        #region Деструкторы

        /// <summary>
        /// Runs the same teardown as Dispose when the object was never disposed. The disposed flag
        /// in DisposeCore stops a second run.
        /// </summary>
        ~PdaExchangeService()
        {
            DisposeCore();
        }

        #endregion

        #region Dispose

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

            // Held under syncActiveJobs so that teardown cannot overlap a Delete or
            // SettingsChanged in progress.
            lock (syncActiveJobs)
            {
                if (remotingServer != null)
                    remotingServer.Dispose();
                scheduler.Dispose();
            }
        }

        #endregion

        #region Методы

        #region Служебные методы

        /// <summary>
        /// Adds jobs for each listed base that is not already in activeJobs. A reload after
        /// DeleteCoreNoLock therefore rebuilds only the removed base and picks up any new one. A
        /// base is skipped when its settings fail to load, when it is not Active (with no message),
        /// or when its user is invalid. Progress goes to the file log line by line, and to the
        /// event log as one entry at the end.
        /// </summary>
        private void LoadPdaExchangeJobs()
        {
            var databaseNames = LoadDatabases();

            var message = "Загружаю задания";
            var logMessage = new StringBuilder();

            using (var logContext = Service.Log.BeginContext())
            {
                logContext.WriteLine(message);
                logMessage.AppendLine(message);
                var loadCount = 0;
                foreach (var name in databaseNames)
                {
                    // The same text serves as a format string for both logs.
                    message = "База '{0}'";
                    logMessage.AppendFormat(message, name).AppendLine();
                    logContext.WriteLine(message, name);
                    if (activeJobs.ContainsKey(name.ToLower()))
                    {
                        message = "Уже загружено";
                        logMessage.AppendLine(message);
                        logContext.WriteLine(message);
                    }
                    else
                    {
                        PdaExchangeInfo exchangeInfo;
                        try
                        {
                            exchangeInfo = PdaExchangeInfo.FromDb(DbUtils.CreateServiceConnectionString(name));
                        }
                        catch (Exception exception)
                        {
                            message = "Ошибка загрузки настроек";
                            logMessage.AppendLine(message);
                            logContext.WriteException(exception, message);
                            continue;
                        }
                            
                        if (exchangeInfo.Active)
                        {
                            var job = new DatabaseJobs(scheduler, name, exchangeInfo);
                            if (!job.IsUserValid)
                            {
                                message = "Не правильный пользователь";
                                logMessage.AppendLine(message);
                                logContext.WriteLine(message);
                            }
                            else
                            {
                                // The base counts as loaded only after its three jobs have been
                                // handed to the scheduler.
                                activeJobs.Add(name.ToLower(), job);
                                foreach (var importJob in job.AllJobs)
                                    scheduler.Add(importJob);
                                loadCount++;
                                message = "Обмен загружен";
                                logMessage.AppendLine(message);
                                logContext.WriteLine(message);
                            }
                        }
                    }
                }

                message = String.Format("Загружено: {0}", loadCount);
                logMessage.AppendLine(message);
                logContext.WriteLine(message);
            }
            ServiceEventLog.Information(logMessage.ToString());
        }

        /// <summary>
        /// Returns only the databases for which PdaExchangeInfo.IsSupported is true. A failure to
        /// list databases yields an empty list, and a failure while checking one base is logged and
        /// that base is skipped.
        /// </summary>
        private static IEnumerable<String> LoadDatabases()
        {
            var result = new List<String>();

            IEnumerable<String> names;

            try
            {
                // On a machine named SQL, compared without case, no databases are listed and
                // nothing is loaded.
                if (String.Compare(Environment.MachineName, "SQL", true) != 0)
                    names = DbUtils.GetSqlDatabases();
                else
                {
                    Service.Log.WriteLine("Это наш SQL! Ничего делать здесь не буду, честно...");
                    names = new List<String>();
                }
            }
            catch (Exception exc)
            {
                ServiceEventLog.Error("Ошибка получения списка баз на MS SQL сервере", exc);
                Service.Log.WriteException(exc, "Ошибка получения списка баз на MS SQL сервере");
                return result;
            }

            foreach (var databaseName in names)
            {
                using (var cnn = DbUtils.CreateServiceConnection(databaseName))
                {
                    try
                    {
                        cnn.Open();
                        try
                        {
                            if (PdaExchangeInfo.IsSupported(cnn))
                                result.Add(databaseName);
                        }
                        finally
                        {
                            cnn.Close();
                        }
                    }
                    catch (Exception exc)
                    {
                        String message = String.Format("Ошибка проверки базы '{0}' на поддержку 'Обмен с КПК'", databaseName);
                        ServiceEventLog.Error(message, exc);
                        Service.Log.WriteException(exc, message);
                        continue;
                    }
                }
            }

            return result;
        }

        #endregion

        #endregion

        #region IService Members

        /// <summary>
        /// Returning null gives this remoting object an unlimited lease, so it stays reachable for
        /// as long as the service runs.
        /// </summary>
        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.Infrastructure)]
        public override Object InitializeLifetimeService()
        {
            return null;
        }

        /// <summary>
        /// Returns null both for an unknown base and when the lookup throws.
        /// </summary>
        public IPdaExchangeJob GetDatabaseJob(String baseName)
        {
            Service.Log.WriteLine("Удаленный вызов GetDatabaseJob('{0}')", baseName);
            try
            {
                return GetJobs(baseName);
            }
            catch (Exception e)
            {
                Service.Log.WriteException(e, "Ошибка вызова GetDatabaseJob");
            }
            return null;
        }

        /// <summary>
        /// Removes the base's jobs and reloads all bases under one lock, so callers never see the
        /// base missing between the two steps. Only bases not yet loaded are built again, so other
        /// bases keep their running jobs.
        /// </summary>
        public void SettingsChanged(String baseName)
        {
            Service.Log.WriteLine("Удаленный вызов SettingsChanged('{0}')", baseName);
            lock (syncActiveJobs)
                try
                {
                    DeleteCoreNoLock(baseName);
                    LoadPdaExchangeJobs();
                }
                catch (Exception e)
                {
                    Service.Log.WriteException(e, "Ошибка вызова SettingsChanged");
                }
        }

        public void Delete(String baseName)
        {
            Service.Log.WriteLine("Удаленный вызов Delete('{0}')", baseName);
            lock (syncActiveJobs)
                try
                {
                    if (!DeleteCoreNoLock(baseName))
                        Service.Log.WriteLine("Задание 'Обмен с КПК' для базы '{0}' не найдено.", baseName);
                }
                catch (Exception e)
                {
                    Service.Log.WriteException(e, "Ошибка вызова Delete");
                }
        }

        /// <summary>
        /// Returns true whenever the call reaches the service.
        /// </summary>
        public Boolean Exists()
        {
            return true;
        }

        /// <summary>
        /// The caller must hold syncActiveJobs. Each job is frozen, taken out of the scheduler and
        /// disposed before the entry is removed. Returns false when the base has no jobs.
        /// </summary>
        private Boolean DeleteCoreNoLock(String baseName)
        {
            var job = GetJobs(baseName);
            if (job == null)
                return false;

            foreach (var jobItem in job.AllJobs)
            {
                jobItem.Frozen = true;
                scheduler.Remove(jobItem);
                jobItem.Dispose();
            }
            activeJobs.Remove(baseName.ToLower());
            return true;
        }

        private DatabaseJobs GetJobs(String baseName)
        {
            // GetJobs takes syncActiveJobs itself. Monitor locks are reentrant, so calls from
            // inside SettingsChanged or Delete do not deadlock.
            lock (syncActiveJobs)
            {
                DatabaseJobs job;
                return activeJobs.TryGetValue(baseName.ToLower(), out job)? job: null;
            }
        }

        #endregion
    }
}
