/*
 * Holds a backup plan (database name, backup folder, optional copy folder, schedule and log
 * settings) and moves it to and from a key/value plan file with the .mbk extension through
 * FileSettings. A plan is built from values, copied from another IBackupPlan, or loaded by passing
 * a file path to ReadPlan. ReadPlan accepts format version 3, version 2 (whose schedule is
 * converted via Schedule.FromOldVersion) and unversioned older files that use their own keys. Save
 * always writes version 3 keys. As a MarshalByRefObject, its remoting lease never expires.
 */
namespace GaldaTix.Utils
{
  using System;
  using System.Collections.Generic;
  using System.IO;

  using GaldaTix.Utils.IO;

  /// <summary>
  /// Описывает план резервного копирования.
  /// Содержит в себе всю информацию, которая необходима, чтобы произвести резервное копирование.
  /// </summary>
  [Serializable]
  public sealed class BackupPlan : MarshalByRefObject, IBackupPlan
  {
    /// <summary>
    /// Расширение файла, содержащего план резервного копирования без точки.
    /// </summary>
    public const string FileExtension = "mbk";

    /// <summary>
    /// Маска для поиска файлов, содержащих планы резервного копирования.
    /// </summary>
    public const string FileSearchMask = "*." + FileExtension;

    /// <summary>
    /// Values are stored as given, with no validation, so check Valid afterwards; a null copy path
    /// becomes an empty string.
    /// </summary>
    public BackupPlan(string name, string baseName, string backupPath, Schedule schedule, int logMin, int deleteOldLogDays, string copyBackupPath)
    {
      this.Name = name;
      this.BaseName = baseName;
      this.BackupPath = backupPath;
      this.Schedule = schedule;
      this.LogMin = logMin;
      this.DeleteOldLogDays = deleteOldLogDays;
      this.CopyBackupPath = copyBackupPath ?? string.Empty;
    }

    /// <summary>
    /// Copies each member of plan, which must not be null, and turns a null copy path into an empty
    /// string.
    /// </summary>
    public BackupPlan(IBackupPlan plan)
    {
      this.Name = plan.Name;
      this.BaseName = plan.BaseName;
      this.BackupPath = plan.BackupPath;
      this.Schedule = plan.Schedule;
      this.LogMin = plan.LogMin;
      this.DeleteOldLogDays = plan.DeleteOldLogDays;
      this.CopyBackupPath = plan.CopyBackupPath ?? string.Empty;
    }

    /// <summary>
    /// Инициализирует новый экземпляр класса <see cref="BackupPlan"/> из файла плана.
    /// </summary>
    /// <param name="fileName">Имя файла плана.</param>
    public BackupPlan(string fileName)
    {
      // Name comes from the file name, so backup/daily.mbk yields the name daily; an unknown
      // version, an empty base or path, or an unreadable schedule throws BackupPlanException.
      this.ReadPlan(fileName);
    }

    public string Name { get; private set; }

    public string BaseName { get; private set; }

    public string BackupPath { get; private set; }

    public string CopyBackupPath { get; private set; }

    public Schedule Schedule { get; private set; }

    public int LogMin { get; private set; }

    public int DeleteOldLogDays { get; private set; }

    /// <summary>
    /// Возвращает true, если план резервного копирования является корректным, иначе false.
    /// </summary>
    public bool Valid
    {
      get
      {
        // ReadPlan enforces these same conditions by throwing when it reads version 2 and 3 files.
        return !string.IsNullOrEmpty(this.BaseName) && !string.IsNullOrEmpty(this.BackupPath) && this.Schedule.IsValid;
      }
    }

    /// <summary>
    /// Возвращает имя файла для данного плана.
    /// </summary>
    public string FileName
    {
      get
      {
        // Gives a bare name with no folder; Path.ChangeExtension replaces any existing extension,
        // so a plan named daily.v2 maps to daily.mbk.
        return Path.ChangeExtension(this.Name, FileExtension);
      }
    }

    /// <summary>
    /// Возвращает список файлов содержащих планы резервного копирования в папке, указанной как параметр.
    /// </summary>
    /// <param name="path">Папка, в которой будет производится поиск планов резервного копирования.</param>
    /// <returns>Список файлов, содержащих планы резервного копирования по соответствующему пути.</returns>
    public static string[] GetPlansFileName(string path)
    {
      // Searches only the top level of path; Directory.GetFiles throws if the folder does not
      // exist.
      return Directory.GetFiles(path, FileSearchMask);
    }

    /// <summary>
    /// Сохраняет план резервного копирования по указанному пути.
    /// Файл сохраняется с именем плана резервного копирования и расширением <see cref="FileExtension"/>.
    /// </summary>
    /// <param name="savePath">Папка, в которую будет сохранен план резервного копирования.</param>
    public void SaveTo(string savePath)
    {
      // Builds the same name as FileName with the folder prepended, so ReadPlan later recovers
      // Name from it.
      string fileName = Path.ChangeExtension(Path.Combine(savePath, this.Name), FileExtension);
      this.Save(fileName);
    }

    [System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags = System.Security.Permissions.SecurityPermissionFlag.Infrastructure)]
    public override object InitializeLifetimeService()
    {
      // вернем бесконечное время жизни объекта
      return (null);
    }

    #region Приватные методы

    /// <summary>
    /// Сохраняет план резервного копирования по указанному имени файла.
    /// </summary>
    /// <param name="fileName">Имя файла, в который будет сохранен план резервного копирования.</param>
    private void Save(string fileName)
    {
      // Stores times as minutes taken from the schedule and the days of week as the integer value
      // of the enum; ReadPlan reads them back from the same keys.
      var settings = new Dictionary<string, object>
      {
        { VersionParameter, PlanFileVersion },
        { BaseParameter, this.BaseName },
        { PathParameter, this.BackupPath },
        { StartTimeParameter, this.Schedule.Begin.TotalMinutes },
        { EndTimeParameter, this.Schedule.End.TotalMinutes },
        { PeriodParameter, this.Schedule.Period.TotalMinutes },
        { DaysOfWeekParameter, (int)this.Schedule.DayOfWeek },
        { LogMinParameter, this.LogMin },
        { DeleteOldLogDaysParameter, this.DeleteOldLogDays },
        { CopyPathParameter, this.CopyBackupPath }
      };
      FileSettings.WriteFile(fileName, settings);
    }

    #region Версия 3

    /// <summary>
    /// ReadPlan accepts both version numbers, but Save only ever writes PlanFileVersion.
    /// </summary>
    private const int OldPlanFileVersion2 = 2;
    private const int PlanFileVersion = 3;
    private const string VersionParameter = "Version";
    private const string PathParameter = "Path";
    private const string BaseParameter = "Base";
    private const string StartTimeParameter = "StartTime";
    private const string EndTimeParameter = "EndTime";
    private const string PeriodParameter = "Period";
    private const string DaysOfWeekParameter = "DaysOfWeek";
    private const string LogMinParameter = "LogMin";
    private const string DeleteOldLogDaysParameter = "DeleteOldLogDays";

    #endregion

    #region Версии 2 и ниже

    private const string OldHourParameter = "hour";
    private const string OldMinParameter = "min";
    private const string OldEvHourParameter = "evhour";
    private const string OldStHourParameter = "sthour";
    private const string OldStMinParameter = "stmin";
    private const string OldEnHourParameter = "enhour";
    private const string OldEnMinParameter = "enmin";
    private const string OldMinLogParameter = "minlog";
    private const string OldRemDay = "remday";

    #endregion
    private const string CopyPathParameter = "CopyPath";

    private void ReadPlan(string fileName)
    {
      var plan = new FileSettings(fileName, true);
      // A file with no Version key is treated as the oldest format, while a Version value that
      // fails to parse becomes -1 and is rejected below.
      var oldVersion = plan[VersionParameter] == null;
      var version = ParseInt(plan[VersionParameter], -1);
      if (version != PlanFileVersion && version != OldPlanFileVersion2 && !oldVersion)
      {
        throw new BackupPlanException(string.Format("Не известная версия ({0}).", version));
      }

      this.Name = Path.GetFileNameWithoutExtension(fileName);
      this.BaseName = plan[BaseParameter];
      if (string.IsNullOrEmpty(this.BaseName))
      {
        throw new BackupPlanException("Имя базы не может быть пустым.");
      }

      this.BackupPath = plan[PathParameter];
      if (string.IsNullOrEmpty(this.BackupPath))
      {
        throw new BackupPlanException("Путь для файлов резервирования не может быть пустым.");
      }

      // Unversioned files take their schedule and log settings from the old keys and return here.
      if (oldVersion)
      {
        this.ReadOldPlan(plan);
        return;
      }

      var start = ParseInt(plan[StartTimeParameter], 0);
      var end = ParseInt(plan[EndTimeParameter], 0);
      var preiod = ParseInt(plan[PeriodParameter], 0);
      // Missing or unparsable times fall back to 0 minutes, and the days-of-week value falls back
      // to 0x7f.
      var dayWeek = (ScheduleDayOfWeek)ParseInt(plan[DaysOfWeekParameter], 0x7f);
      // Version 2 uses the same key names but a different schedule layout, so its schedule is
      // converted through ScheduleOld.
      if (version == OldPlanFileVersion2)
      {
        var old = new ScheduleOld(preiod, start, end, dayWeek);
        this.Schedule = Schedule.FromOldVersion(old);
      }
      else
      {
        this.Schedule = new Schedule(new ScheduleTime(preiod), new ScheduleTime(start), new ScheduleTime(end), dayWeek);
      }

      if (!this.Schedule.IsValid)
      {
        throw new BackupPlanException("Расписание не правильное.");
      }

      // Both defaults apply when a key is missing or is not an integer: 15 for LogMin and 3 for
      // DeleteOldLogDays.
      this.LogMin = ParseInt(plan[LogMinParameter], 15);
      this.DeleteOldLogDays = ParseInt(plan[DeleteOldLogDaysParameter], 3);
      this.CopyBackupPath = plan[CopyPathParameter] ?? string.Empty;
    }

    private void ReadOldPlan(FileSettings plan)
    {
      // A non-empty hour key means one daily run, so hour 2 and min 30 give 150 minutes and the
      // window ends five minutes later, at 155.
      if (!string.IsNullOrEmpty(plan[OldHourParameter]))
      {
        var hours = ParseInt(plan[OldHourParameter], 0);
        var min = ParseInt(plan[OldMinParameter], 0);
        var time = hours * 60 + min;
        this.Schedule = new Schedule(new ScheduleTime(time), new ScheduleTime(time), new ScheduleTime(time + 5), ScheduleDayOfWeek.EveryDay);
      }
      else if (!string.IsNullOrEmpty(plan[OldEvHourParameter]))
      {
        // Otherwise evhour gives the period in hours over a start/end window; for example evhour
        // 3, sthour 8, stmin 0, enhour 20 and enmin 30 give period 180, start 480 and end 1230.
        var period = ParseInt(plan[OldEvHourParameter], 0) * 60;
        var start = ParseInt(plan[OldStHourParameter], 0) * 60 + ParseInt(plan[OldStMinParameter], 0);
        var end = ParseInt(plan[OldEnHourParameter], 0) * 60 + ParseInt(plan[OldEnMinParameter], 0);
        this.Schedule = new Schedule(new ScheduleTime(period), new ScheduleTime(start), new ScheduleTime(end), ScheduleDayOfWeek.EveryDay);
      }
      else
      {
        // A file with neither an hour key nor an evhour key cannot be read.
        throw new BackupPlanException("Не известный формат файла плана резервирования.");
      }

      this.LogMin = ParseInt(plan[OldMinLogParameter], 15);
      this.DeleteOldLogDays = ParseInt(plan[OldRemDay], 3);
    }

    private static int ParseInt(string s, int defaultValue)
    {
      int result;
      // A null, empty, non-numeric or out-of-range string yields defaultValue instead of throwing.
      return int.TryParse(s, out result) ? result : defaultValue;
    }

    #endregion
  }
}
