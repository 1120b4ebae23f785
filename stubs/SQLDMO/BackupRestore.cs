// Заменяет объекты SQL-DMO (COM, sqldmo.dll) Backup и Restore: BACKUP DATABASE/LOG ... TO DISK,
// RESTORE DATABASE/LOG ... FROM DISK (WITH MOVE, REPLACE, RECOVERY/NORECOVERY), RESTORE HEADERONLY и
// FILELISTONLY; ход выполнения (STATS) приходит событием PercentComplete.
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.InteropServices;

namespace SQLDMO
{
    public delegate void BackupSink_PercentCompleteEventHandler(string Message, int Percent);

    public delegate void RestoreSink_PercentCompleteEventHandler(string Message, int Percent);

    /// <summary>
    /// Резервное копирование (интерфейс SQL-DMO Backup).
    /// </summary>
    [CoClass(typeof(BackupClass))]
    public interface Backup
    {
        string Database { get; set; }

        SQLDMO_BACKUP_TYPE Action { get; set; }

        /// <summary>
        /// Файлы копии (мультистрока SQL-DMO: [файл1],[файл2]).
        /// </summary>
        string Files { get; set; }

        void SQLBackup(SQLServer ServerObject);

        event BackupSink_PercentCompleteEventHandler PercentComplete;
    }

    /// <summary>
    /// Реализация <see cref="Backup"/>.
    /// </summary>
    public class BackupClass : Backup
    {
        public string Database { get; set; }

        public SQLDMO_BACKUP_TYPE Action { get; set; }

        public string Files { get; set; }

        public event BackupSink_PercentCompleteEventHandler PercentComplete;

        public void SQLBackup(SQLServer ServerObject)
        {
            var parameters = new List<SqlParameter>();
            // SQLDMOBackup_Files gets the same BACKUP DATABASE text as a full backup in this stub,
            // unlike SQL-DMO, where that action backs up only the files or filegroups named in the
            // DatabaseFiles and DatabaseFileGroups properties.
            var text = (Action == SQLDMO_BACKUP_TYPE.SQLDMOBackup_Log ? "BACKUP LOG " : "BACKUP DATABASE ") + DatabaseClass.Quote(Database) + " TO "
                + Multistring.DiskList(Files, parameters)
                + (Action == SQLDMO_BACKUP_TYPE.SQLDMOBackup_Incremental ? " WITH DIFFERENTIAL, STATS = 10" : " WITH STATS = 10");
            ((SQLServerClass)ServerObject).Run(null, text, parameters.ToArray(), command => command.ExecuteNonQuery(),
                (message, percent) => { if (PercentComplete != null) PercentComplete(message, percent); });
        }
    }

    /// <summary>
    /// Восстановление и чтение копий (интерфейс SQL-DMO Restore).
    /// </summary>
    [CoClass(typeof(RestoreClass))]
    public interface Restore
    {
        string Database { get; set; }

        SQLDMO_RESTORE_TYPE Action { get; set; }

        /// <summary>
        /// Файлы копии (мультистрока SQL-DMO: [файл1],[файл2]).
        /// </summary>
        string Files { get; set; }

        bool ReplaceDatabase { get; set; }

        /// <summary>
        /// Переносимые файлы: мультистрока пар [логическое имя],[новый путь].
        /// </summary>
        string RelocateFiles { get; set; }

        /// <summary>
        /// Последнее восстановление цепочки: база выходит из состояния восстановления (RECOVERY).
        /// </summary>
        bool LastRestore { get; set; }

        void SQLRestore(SQLServer ServerObject);

        QueryResults ReadBackupHeader(SQLServer ServerObject);

        QueryResults ReadFileList(SQLServer ServerObject);

        event RestoreSink_PercentCompleteEventHandler PercentComplete;
    }

    /// <summary>
    /// Реализация <see cref="Restore"/>.
    /// </summary>
    public class RestoreClass : Restore
    {
        public RestoreClass()
        {
            LastRestore = true;
        }

        public string Database { get; set; }

        public SQLDMO_RESTORE_TYPE Action { get; set; }

        public string Files { get; set; }

        public bool ReplaceDatabase { get; set; }

        public string RelocateFiles { get; set; }

        public bool LastRestore { get; set; }

        public event RestoreSink_PercentCompleteEventHandler PercentComplete;

        public void SQLRestore(SQLServer ServerObject)
        {
            var parameters = new List<SqlParameter>();
            // SQLDMORestore_Files gets the same RESTORE DATABASE text as a full restore in this
            // stub, unlike SQL-DMO, where that action restores only the files or filegroups named
            // in the DatabaseFiles and DatabaseFileGroups properties.
            var text = (Action == SQLDMO_RESTORE_TYPE.SQLDMORestore_Log ? "RESTORE LOG " : "RESTORE DATABASE ") + DatabaseClass.Quote(Database) + " FROM "
                + Multistring.DiskList(Files, parameters) + " WITH ";
            if (Action != SQLDMO_RESTORE_TYPE.SQLDMORestore_Log && !string.IsNullOrEmpty(RelocateFiles))
            {
                var pairs = Multistring.Parse(RelocateFiles);
                for (var i = 0; i + 1 < pairs.Count; i += 2)
                {
                    text += string.Format("MOVE @logical{0} TO @physical{0}, ", i / 2);
                    parameters.Add(new SqlParameter("@logical" + i / 2, pairs[i]));
                    parameters.Add(new SqlParameter("@physical" + i / 2, pairs[i + 1]));
                }
            }
            if (ReplaceDatabase)
                text += "REPLACE, ";
            text += (LastRestore ? "RECOVERY" : "NORECOVERY") + ", STATS = 10";
            ((SQLServerClass)ServerObject).Run(null, text, parameters.ToArray(), command => command.ExecuteNonQuery(),
                (message, percent) => { if (PercentComplete != null) PercentComplete(message, percent); });
        }

        public QueryResults ReadBackupHeader(SQLServer ServerObject)
        {
            // Колонки LSN SQL-DMO называет как SQL Server 2000 (FirstLsn, LastLsn, CheckpointLsn,
            // DatabaseBackupLsn), а сервер с 2005 года - FirstLSN...: имена приводятся к SQL-DMO.
            var results = (QueryResultsClass)Read(ServerObject, "RESTORE HEADERONLY FROM ");
            foreach (DataColumn column in results.Table.Columns)
                if (column.ColumnName.EndsWith("LSN"))
                    column.ColumnName = column.ColumnName.Substring(0, column.ColumnName.Length - 2) + "sn";
            return results;
        }

        public QueryResults ReadFileList(SQLServer ServerObject)
        {
            return Read(ServerObject, "RESTORE FILELISTONLY FROM ");
        }

        private QueryResults Read(SQLServer server, string text)
        {
            var parameters = new List<SqlParameter>();
            text += Multistring.DiskList(Files, parameters);
            return ((SQLServerClass)server).Query(null, text, parameters.ToArray());
        }
    }
}
