/*
 * Client proxy for the MarketBackup IPC endpoint. Its object name does not follow the ...Service
 * pattern used by the other endpoints. The base constructor connects and probes the server. After
 * that, each member forwards to the remote service and returns its results unchanged: the plan
 * name enumerator, the backup job for a plan, and the bool results of adding, removing and
 * renaming plans.
 */
using System.Collections.Generic;
using GaldaTix.Remoting.MarketBackup;
using IpcRemotingClient = GaldaTix.Remoting.IpcRemotingClient<GaldaTix.Remoting.MarketBackup.IService>;
namespace GaldaTix.Remoting.MarketBackup.Client
{
    public class MarketBackupService : IpcRemotingClient, IService
    {
        public MarketBackupService() : base(RemotingSettings.PortName, RemotingSettings.ObjectName)
        {
        }
        #region IService Members
        public IEnumerator<string> GetPlanNames()
        {
            return this.Service.GetPlanNames();
        }
        public IBackupJob GetBackupJob(string planName)
        {
            return this.Service.GetBackupJob(planName);
        }
        public bool AddBackupJob(string planName)
        {
            return this.Service.AddBackupJob(planName);
        }
        public bool RemoveBackupJob(string planName)
        {
            return this.Service.RemoveBackupJob(planName);
        }
        public bool RenamePlan(string oldPlanName, string newPlanName)
        {
            return this.Service.RenamePlan(oldPlanName, newPlanName);
        }
        #endregion
    }
}
