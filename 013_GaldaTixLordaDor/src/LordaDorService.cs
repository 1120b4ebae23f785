/*
 * Hosts the exchange service: at start it finds every database that supports the exchange, builds
 * a DatabaseJobs for each active one with a valid user, and adds the jobs to one shared
 * JobScheduler. It then publishes itself over IPC remoting so clients can fetch a database's jobs,
 * delete them or reload them after a settings change. The _activeJobs map, keyed by lower-cased
 * database name, is the shared state; remote calls that change it lock _syncActiveJobs.
 */
using System;
using System.Collections.Generic;
using System.Security.Permissions;
using GaldaTix.Remoting;
using GaldaTix.Remoting.LordaDor;
using GaldaTix.Utils.Db;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Threading;

namespace GaldaTix.LordaDor
{
    sealed class LordaDorService: MarshalByRefObject, IService
    {
        bool _disposed;
        readonly IpcRemotingServer _remotingServer;
        /// <summary>
        /// Keys are lower-cased on every add, lookup and remove, so database names match regardless
        /// of case.
        /// </summary>
        readonly Dictionary<string, DatabaseJobs> _activeJobs = new Dictionary<string, DatabaseJobs>();
        readonly object _syncActiveJobs = new object();
        /// <summary>
        /// Runs every job of every loaded database; logging is on only when advanced logging is
        /// enabled.
        /// </summary>
        readonly JobScheduler _scheduler = new JobScheduler(Service.ServiceUtils.IsAdvancedLogging
                                                                ? Service.Log
                                                                : Log.Null);

        /// <summary>
        /// A failure while loading jobs is logged and the remoting server is still started, so
        /// clients can reach the service and trigger a reload later. A failure creating the server
        /// leaves _remotingServer null, which DisposeCore allows for.
        /// </summary>
        public LordaDorService() {
            Service.ServiceUtils.DebugBreak();
            try {
                using (Service.ServiceUtils.BeginUseMemory()) {
                    try {
                        LoadLordaDorJobs();
                    } catch (Exception exception) {
                        Service.Log.WriteException(exception, "Ошибка загрузки заданий для 'Обмена с САП Молния'");
                    }
                }
                _remotingServer = new IpcRemotingServer("GaldaTix.LordaDor",
                                                        "LordaDorService",
                                                        this);
            } catch (Exception exception) {
                Service.Log.WriteException(exception, "Ошибка запуска LordaDorService");
            }
        }
        /// <summary>
        /// DisposeCore is guarded by _disposed, so running it from both Dispose and the finalizer
        /// disposes only once.
        /// </summary>
        ~LordaDorService() {
            DisposeCore();
        }

        void DisposeCore() {
            if (_disposed) return;
            _disposed = true;
            lock (_syncActiveJobs) {
                if (_remotingServer != null)
                    _remotingServer.Dispose();
                _scheduler.Dispose();
            }
        }


        /// <summary>
        /// Collects every status line both in the service log and in a StringBuilder that is
        /// written as one Information entry to the Windows event log at the end. Databases that are
        /// already loaded, whose settings fail to load, that are inactive or that have an invalid
        /// user are skipped. Only inactive ones are skipped without a message.
        /// </summary>
        void LoadLordaDorJobs() {
            var databases = LoadDatabases();
            string message = "Загружаю задания";
            var sb = new System.Text.StringBuilder();
            using (var log = Service.Log.BeginContext()) {
                log.WriteLine(message);
                sb.AppendLine(message);
                int countLoadJobs = 0;
                foreach (var database in databases) {
                    message = "База '{0}'";
                    sb.AppendFormat(message, database).AppendLine();
                    log.WriteLine(message, database);
                    // This lets SettingsChanged rerun the whole load: databases still in the map
                    // are left alone, and only the removed one is rebuilt.
                    if (_activeJobs.ContainsKey(database.ToLower())) {
                        message = "Уже загружено";
                        sb.AppendLine(message);
                        log.WriteLine(message);
                        continue;
                    }
                    GaldaTix.Utils.LordaDor.LordaDorInfo exchangeInfo;
                    try {
                        exchangeInfo = GaldaTix.Utils.LordaDor.LordaDorInfo.FromDb(DbUtils.CreateServiceConnectionString(database));
                    } catch (Exception exception) {
                        message = "Ошибка загрузки настроек";
                        sb.AppendLine(message);
                        log.WriteException(exception, message);
                        continue;
                    }
                    if (!exchangeInfo.Active)
                        continue;
                    var job = new DatabaseJobs(_scheduler, database, exchangeInfo);
                    // DatabaseJobs reports an invalid user through IsUserValid rather than by
                    // throwing, so it is checked here before anything is registered.
                    if (!job.IsUserValid) {
                        message = "Не правильный пользователь";
                        sb.AppendLine(message);
                        log.WriteLine(message);
                        continue;
                    }
                    // The database is added to the map before its jobs reach the scheduler, so a
                    // later Delete can find and remove all three.
                    _activeJobs.Add(database.ToLower(), job);
                    foreach (var chicagoExchangeJob in job.AllJobs)
                        _scheduler.Add(chicagoExchangeJob);
                    // Counts databases, not jobs; each database adds three jobs. For example, five
                    // supported databases with one already loaded and one inactive give "Loaded:
                    // 3".
                    countLoadJobs++;
                    message = "Обмен загружен";
                    sb.AppendLine(message);
                    log.WriteLine(message);
                }
                message = string.Format("Загружено: {0}", countLoadJobs);
                sb.AppendLine(message);
                log.WriteLine(message);
            }
            ServiceEventLog.Information(sb.ToString());
        }

        /// <summary>
        /// Returns an empty list if the server's database list cannot be read. A database whose
        /// support check fails is logged and skipped, and the rest are still checked.
        /// </summary>
        static IEnumerable<string> LoadDatabases() {
            List<string> databases=new List<string>();
            IEnumerable<string> bases;
            try {
                // The comparison ignores case, so on a machine named "SQL" in any case no
                // databases are listed and no jobs load.
                if (string.Compare("SQL", Environment.MachineName, true) != 0) {
                    bases = DbUtils.GetSqlDatabases();
                } else {
                    Service.Log.WriteLine("Это наш SQL! Ничего делать здесь не буду, честно...");
                    bases = new List<string>();
                }
            } catch (Exception exception) {
                ServiceEventLog.Error("Ошибка получения списка баз на MS SQL сервере", exception);
                Service.Log.WriteException(exception, "Ошибка получения списка баз на MS SQL сервере");
                return databases;
            }
            foreach (var name in bases) {
                // The connection is opened and closed for each database and disposed in the outer
                // finally even when Open throws.
                var connection = DbUtils.CreateServiceConnection(name);
                try {
                    connection.Open();
                    try {
                        if (GaldaTix.Utils.LordaDor.LordaDorInfo.IsSupported(connection))
                            databases.Add(name);
                    } finally {
                        connection.Close();
                    }
                } catch (Exception exception) {
                    var message = string.Format("Ошибка проверки базы '{0}' на поддержку 'Обмен с САП Молния'", name);
                    ServiceEventLog.Error(message, exception);
                    Service.Log.WriteException(exception, message);
                } finally {
                    connection.Dispose();
                }

            }
            return databases;
        }

        /// <summary>
        /// Returning null gives the remoting lease no expiry, so the published object stays alive
        /// while the process runs.
        /// </summary>
        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.Infrastructure)]
        public override object InitializeLifetimeService() {//Вечная инициализация
            return null;
        }

        /// <summary>
        /// The caller must already hold _syncActiveJobs. GetJobs takes the same lock again, which
        /// is allowed because Monitor locks are re-entrant. Each job is frozen before it is taken
        /// out of the scheduler and disposed. Returns false when the database has no jobs.
        /// </summary>
        bool DeleteCoreNoLock(string baseName) {
            var job = GetJobs(baseName);
            if (job == null)
                return false;
            foreach (var chicagoExchangeJob in job.AllJobs) {
                chicagoExchangeJob.Frozen = true;
                _scheduler.Remove(chicagoExchangeJob);
                chicagoExchangeJob.Dispose();
            }
            _activeJobs.Remove(baseName.ToLower());
            return true;
        }

        private DatabaseJobs GetJobs(string baseName) {
            lock (_syncActiveJobs) {
                DatabaseJobs job;
                return _activeJobs.TryGetValue(baseName.ToLower(), out job) ? job : null;
            }
        }
        public void Dispose() {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Any exception is logged and turned into null, the same result a client gets for an
        /// unknown database.
        /// </summary>
        public ILordaDorJob GetDatabaseJob(string baseName) {
            Service.Log.WriteLine("Удаленный вызов GetDatabaseJob('{0}')", baseName);
            try {
                return GetJobs(baseName);
            } catch (Exception exception) {
                Service.Log.WriteException(exception, "Ошибка вызова GetDatabaseJob");
            }
            return null;
        }

        /// <summary>
        /// Drops the database's jobs and reruns the full load under the lock. If the new settings
        /// are inactive or the user is invalid, the database ends up with no jobs.
        /// </summary>
        public void SettingsChanged(string baseName) {
            Service.Log.WriteLine("Удаленный вызов SettingsChanged('{0}')", baseName);
            lock (_syncActiveJobs) {
                try {
                    DeleteCoreNoLock(baseName);
                    LoadLordaDorJobs();
                } catch (Exception exception) {
                    Service.Log.WriteException(exception, "Ошибка вызова SettingsChanged");
                }
            }
        }

        public void Delete(string baseName) {
            Service.Log.WriteLine("Удаленный вызов Delete('{0}')", baseName);
            lock (_syncActiveJobs) {
                try {
                    if (!DeleteCoreNoLock(baseName))
                        Service.Log.WriteLine("Задание 'Обмен с КПК' для базы '{0}' не найдено.", baseName);
                } catch (Exception exception) {
                    Service.Log.WriteException(exception, "Ошибка вызова Delete");
                }
            }
        }

        /// <summary>
        /// Always true; lets a remoting client check that the service object answers.
        /// </summary>
        public bool Exists() {
            return true;
        }
    }
}
