// Заменяет перечисления SQL-DMO (COM, sqldmo.dll) с их числовыми значениями.
using System;

namespace SQLDMO
{
    public enum SQLDMO_SVCSTATUS_TYPE
    {
        SQLDMOSvc_Unknown = 0,
        SQLDMOSvc_Running = 1,
        SQLDMOSvc_Paused = 2,
        SQLDMOSvc_Stopped = 3,
        SQLDMOSvc_Starting = 4,
        SQLDMOSvc_Stopping = 5,
        SQLDMOSvc_Continuing = 6,
        SQLDMOSvc_Pausing = 7
    }

    /// <summary>
    /// Биты состояния базы (как в sysdatabases.status).
    /// </summary>
    [Flags]
    public enum SQLDMO_DBSTATUS_TYPE
    {
        SQLDMODBStat_Normal = 0,
        SQLDMODBStat_Loading = 32,
        SQLDMODBStat_Recovering = 192,
        SQLDMODBStat_Suspect = 256,
        SQLDMODBStat_Offline = 512,
        SQLDMODBStat_Standby = 1024
    }

    public enum SQLDMO_LOGIN_TYPE
    {
        SQLDMOLogin_NTUser = 0,
        SQLDMOLogin_NTGroup = 1,
        SQLDMOLogin_Standard = 2
    }

    public enum SQLDMO_BACKUP_TYPE
    {
        SQLDMOBackup_Database = 0,
        SQLDMOBackup_Incremental = 1,
        SQLDMOBackup_Files = 2,
        SQLDMOBackup_Log = 3
    }

    public enum SQLDMO_RESTORE_TYPE
    {
        SQLDMORestore_Database = 0,
        SQLDMORestore_Files = 1,
        SQLDMORestore_Log = 2
    }

    public enum SQLDMO_RECOVERY_TYPE
    {
        SQLDMORecovery_Simple = 0,
        SQLDMORecovery_BulkLogged = 1,
        SQLDMORecovery_Full = 2,
        SQLDMORecovery_Unknown = 3
    }

    public enum SQLDMO_EXEC_TYPE
    {
        SQLDMOExec_Default = 0,
        SQLDMOExec_NoCommandTerm = 1,
        SQLDMOExec_ContinueOnError = 2,
        SQLDMOExec_NoExec = 4,
        SQLDMOExec_ParseOnly = 8,
        SQLDMOExec_QI_ON = 16
    }
}
