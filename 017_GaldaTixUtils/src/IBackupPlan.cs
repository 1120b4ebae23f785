/*
 * Declares the read-only settings of a backup plan: names, two paths, a schedule and two integer
 * limits.
 */
namespace GaldaTix.Utils
{
  /// <summary>
  /// План резервного копирования.
  /// </summary>
  public interface IBackupPlan
  {
    string Name { get; }

    string BaseName { get; }

    string BackupPath { get; }

    string CopyBackupPath { get; }

    Schedule Schedule { get; }

    int LogMin { get; }

    int DeleteOldLogDays { get; }
  }
}
