/*
 * Checks the MarketBackup service inside a separately started host process. The Host fixture
 * copies the host executable and four assemblies into a fresh temp folder, starts it under mono
 * and hands out connections, retrying until the host answers. Each test saves a BackupPlan file
 * into the folder of ServiceConfig.ConfigPath before telling the service the plan's name. It then
 * checks the job through the IBackupJob the service returns, and deletes the plan files it wrote
 * in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using GaldaTix.Configs.MarketBackup;
using GaldaTix.Remoting.MarketBackup;
using GaldaTix.Remoting.MarketBackup.Client;
using GaldaTix.Utils;
using Xunit;

namespace GaldaTix.Tests
{
    /// <summary>
    /// The MarketBackup service as the host loads it (the host runs as a child process in a folder of its own),
    /// driven over its IPC endpoint like the manager's plan form: the plan file is written first, then the service is told.
    /// </summary>
    [Collection("IPC")]
    public class MarketBackupTests : IClassFixture<MarketBackupTests.Host>
    {
        /// <summary>
        /// Created once for the class through IClassFixture; Dispose kills the host if it still
        /// runs and deletes its folder recursively.
        /// </summary>
        public sealed class Host : IDisposable
        {
            /// <summary>
            /// The GUID gives each run a folder of its own.
            /// </summary>
            private readonly string folder = Path.Combine(Path.GetTempPath(), "MarketBackupHost_" + Guid.NewGuid().ToString("N"));
            private readonly Process process;

            public Host()
            {
                Directory.CreateDirectory(folder);
                // Only these five files are copied; File.Copy throws if any of them is missing
                // from the test output folder.
                foreach (string file in new[] { "GaldaTix.MarketService.exe", "GaldaTix.Remoting.dll", "GaldaTix.Utils.dll", "GaldaTix.Configs.dll", "GaldaTix.MarketBackup.dll" })
                    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(folder, file));
                var start = new ProcessStartInfo("mono", "GaldaTix.MarketService.exe") { WorkingDirectory = folder, UseShellExecute = false };
                // MONO_IOMAP=all makes mono tolerate case and path separator differences in file
                // names.
                start.EnvironmentVariables["MONO_IOMAP"] = "all";
                process = Process.Start(start);
            }

            public MarketBackupService Connect()
            {
                // Retries every half second for up to a minute; the exception filter swallows
                // failures only while the deadline lies ahead and the host has not exited, so a
                // dead host or a timeout lets the last exception through.
                for (DateTime until = DateTime.Now.AddSeconds(60); ; Thread.Sleep(500))
                {
                    try
                    {
                        return new MarketBackupService();
                    }
                    catch (Exception) when (DateTime.Now < until && !process.HasExited)
                    {
                    }
                }
            }

            public void Dispose()
            {
                if (!process.HasExited)
                    process.Kill();
                Directory.Delete(folder, true);
            }
        }

        /// <summary>
        /// Plans live in the folder of the service's config file, one file per plan named after it
        /// with the .mbk extension, as the finally blocks show.
        /// </summary>
        private static readonly string PlansPath = Path.GetDirectoryName(ServiceConfig.ConfigPath);
        /// <summary>
        /// Shared by both tests; the first ScheduleTime argument is 1.
        /// </summary>
        private static readonly Schedule EveryMinute = new Schedule(new ScheduleTime(1), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay);
        private readonly Host host;

        public MarketBackupTests(Host host)
        {
            this.host = host;
        }

        [Fact]
        [Trait("Category", "SqlServer")]
        public void PlanAddedOverIpcRunsOnItsScheduleAndLeavesBackupFiles()
        {
            // GALDATIX_TEST_BASE picks the database to back up, Market by default; backup file
            // names use it lower-cased.
            string baseName = Environment.GetEnvironmentVariable("GALDATIX_TEST_BASE") ?? "Market";
            string name = "Test " + Guid.NewGuid().ToString("N");
            string backupPath = Path.Combine(Path.GetTempPath(), name);
            string copyPath = Path.Combine(backupPath, "copy");
            Directory.CreateDirectory(copyPath);
            // A log backup file in the same naming pattern, dated four days back; the test expects
            // it deleted by the time the job is removed.
            string oldLog = Path.Combine(backupPath, baseName.ToLower() + "_tlog_200001010000.trn");
            File.WriteAllText(oldLog, "");
            File.SetLastWriteTime(oldLog, DateTime.Now.AddDays(-4));
            try
            {
                using (var service = host.Connect())
                {
                    // The plan is saved before AddBackupJob, because the service is told only its
                    // name; the fifth argument is the plan's LogMin, 1 here.
                    new BackupPlan(name, baseName, backupPath, EveryMinute, 1, 3, copyPath).SaveTo(PlansPath);
                    Assert.True(service.AddBackupJob(name));
                    IBackupJob job = service.GetBackupJob(name);
                    // The first run comes one to two minutes after the job is added; the log backup waits for the full one
                    // of the same minute (made first, it would fail without a database backup and come a minute later).
                    for (DateTime until = DateTime.Now.AddMinutes(3); job.LastLogTime == DateTime.MinValue && DateTime.Now < until; )
                        Thread.Sleep(1000);
                    // MinValue here means no log backup was made within the three minutes.
                    Assert.NotEqual(DateTime.MinValue, job.LastLogTime);
                    // Both backups must fall in the same minute, compared as yyyyMMddHHmm.
                    Assert.Equal(job.LastBackTime.ToString("yyyyMMddHHmm"), job.LastLogTime.ToString("yyyyMMddHHmm"));
                    // Removed while the connection is still open, before the files are checked.
                    Assert.True(service.RemoveBackupJob(name));
                }
                // Exactly one full backup named after the base, a copy of it with the same name in
                // copyPath, and a single .trn, the new log, since the old one is gone.
                string full = Assert.Single(Directory.GetFiles(backupPath, baseName.ToLower() + "_db_*.BAK"));
                Assert.True(File.Exists(Path.Combine(copyPath, Path.GetFileName(full))));
                Assert.Single(Directory.GetFiles(backupPath, "*.trn"));
                Assert.False(File.Exists(oldLog));
            }
            finally
            {
                // Runs even when an assertion fails, so no plan file or backup folder outlives the
                // test.
                File.Delete(Path.Combine(PlansPath, name + ".mbk"));
                Directory.Delete(backupPath, true);
            }
        }

        /// <summary>
        /// Walks one job through its life without waiting for a run: add, a duplicate add that must
        /// return false, a plan change reread by ChangePlan, a rename and two removals, the second
        /// returning false.
        /// </summary>
        [Fact]
        public void ChangePlanRenamePlanAndRemoveBackupJobActOnTheJobs()
        {
            string name = "Test " + Guid.NewGuid().ToString("N"), newName = name + " renamed";
            // The temp folder itself serves as the backup path; this test never reads its
            // contents.
            string backupPath = Path.GetTempPath();
            try
            {
                using (var service = host.Connect())
                {
                    new BackupPlan(name, "Market", backupPath, EveryMinute, 15, 3, null).SaveTo(PlansPath);
                    Assert.True(service.AddBackupJob(name));
                    Assert.False(service.AddBackupJob(name));
                    IBackupJob job = service.GetBackupJob(name);
                    Assert.Equal(15, job.Plan.LogMin);

                    // The job still shows 15 until ChangePlan rereads the rewritten file, after
                    // which it shows 30.
                    new BackupPlan(name, "Market", backupPath, EveryMinute, 30, 3, null).SaveTo(PlansPath);
                    Assert.True(job.ChangePlan());
                    Assert.Equal(30, job.Plan.LogMin);

                    // The new plan file is written and the old one deleted before RenamePlan is
                    // called.
                    new BackupPlan(newName, "Market", backupPath, EveryMinute, 30, 3, null).SaveTo(PlansPath);
                    File.Delete(Path.Combine(PlansPath, name + ".mbk"));
                    Assert.True(service.RenamePlan(name, newName));
                    Assert.Null(service.GetBackupJob(name));
                    Assert.Equal(newName, service.GetBackupJob(newName).Plan.Name);
                    // GetPlanNames hands back an enumerator, walked by hand to find the new name.
                    IEnumerator<string> names = service.GetPlanNames();
                    bool listed = false;
                    while (names.MoveNext())
                        listed |= names.Current == newName;
                    Assert.True(listed);

                    Assert.True(service.RemoveBackupJob(newName));
                    Assert.Null(service.GetBackupJob(newName));
                    Assert.False(service.RemoveBackupJob(newName));
                }
            }
            finally
            {
                // Both names are deleted because the test may stop before or after the rename;
                // File.Delete does nothing for a missing file.
                File.Delete(Path.Combine(PlansPath, name + ".mbk"));
                File.Delete(Path.Combine(PlansPath, newName + ".mbk"));
            }
        }
    }
}
