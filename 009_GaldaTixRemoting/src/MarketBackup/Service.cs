/*
 * Backup contract keyed by plan name. Clients list, fetch, add, remove or rename plans. Each job
 * exposes its plan, its last backup and last log times, and a plan change.
 */
using System;
using System.Collections.Generic;
using GaldaTix.Utils;
namespace GaldaTix.Remoting.MarketBackup
{
    public interface IService : IBaseService
    {
        IEnumerator<string> GetPlanNames();
        IBackupJob GetBackupJob(string planName);
        bool AddBackupJob(string planName);
        bool RemoveBackupJob(string planName);
        bool RenamePlan(string oldPlanName, string newPlanName);
    }

    public interface IBackupJob
    {
        IBackupPlan Plan { get; }
        DateTime LastBackTime { get; }
        DateTime LastLogTime { get; }
        bool ChangePlan();
    }
}
