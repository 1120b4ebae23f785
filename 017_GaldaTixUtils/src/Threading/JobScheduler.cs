using System;
using System.Collections.Generic;
using System.Threading;
using GaldaTix.Utils.Logging;

namespace GaldaTix.Utils.Threading
{
  /// <summary>
  ///  класс, управляющий выполнением заданий (Job).
  /// </summary>
  public sealed class JobScheduler : IDisposable
  {
    /// <summary>
    /// Значение путсого интервала: INFINITY.
    /// </summary>
    private static readonly TimeSpan InfiniteInterval = TimeSpan.FromMilliseconds(-1);

    /// <summary>
    /// Интервал времени по прошествии которого считается,
    /// что поток не нужно использовать.
    /// </summary>
    private static readonly TimeSpan DownTimeInterval = TimeSpan.FromMinutes(2);
    /// <summary>
    /// Число потоков в пуле по умолчанию.
    /// </summary>
    public const int DefaultMaxThreads = 5;

    /// <summary>
    /// Интервал с которым запускается планировщик заданий.
    /// </summary>
    private static readonly TimeSpan SchedulerInterval = TimeSpan.FromMinutes(1);

    /// <summary>
    /// Интервал с которым просматривается очередь заданий.
    /// </summary>
    private static readonly TimeSpan ExecuteInterval = TimeSpan.FromSeconds(1);

    /// <summary>
    /// Объект синхронизации для коллекции заданий.
    /// </summary>
    private readonly object syncJobs = new object();
    /// <summary>
    /// Объект синхронизации для планировщика заданий.
    /// </summary>
    private readonly object syncScheduler = new object();
    /// <summary>
    /// Объект синхронизации для коллекции потоков.
    /// </summary>
    private readonly object syncThreads = new object();
    /// <summary>
    /// Журнал работы.
    /// </summary>
    private readonly DebugLog debugLog;
    /// <summary>
    /// Таймер запуска ExecuteHandler.
    /// </summary>
    private readonly TimerEx executeTimer;
    /// <summary>
    /// Коллекция потоков.
    /// </summary>
    private readonly List<JobThread> threads = new List<JobThread>();
    /// <summary>
    /// Максимально число потоков в пуле.
    /// </summary>
    private readonly int maxThreads;
    /// <summary>
    /// Журнал.
    /// </summary>
    private readonly ILog log;
    /// <summary>
    /// Очередь на выполнение.
    /// </summary>
    private readonly Queue<Job> queueJobs;

    /// <summary>
    /// Коллекция заданий.
    /// </summary>
    private readonly List<Job> jobs = new List<Job>();

    /// <summary>
    /// Таймер запускающий SchedulerHandler.
    /// </summary>
    private readonly TimerEx schedulerTimer;

    /// <summary>
    /// Выгружен ли объект.
    /// </summary>
    private bool disposed;

    /// <summary>
    /// Запущен ли (включен) таймер запускающий ExecuteHandler.
    /// </summary>
    private bool isExecuteTimerStarted;

    /// <summary>
    /// Конструктор.
    /// </summary>
    public JobScheduler() : this(DefaultMaxThreads, new NullLog()) {}

    /// <summary>
    /// Конструктор.
    /// </summary>
    /// <param name="log"> Журнал.</param>
    public JobScheduler(ILog log) : this(DefaultMaxThreads, log) { }

    /// <summary>
    /// Конструктор.
    /// </summary>
    public JobScheduler(int maxThreads) : this(maxThreads, new NullLog()) { }


    /// <summary>
    /// Конструктор.
    /// </summary>
    /// <param name="log">Журнал.</param>
    /// <param name="maxThreads">Запускать не более maxTaskNumber в пуле потоков.</param>
    public JobScheduler(int maxThreads, ILog log)
    {
      if (maxThreads <= 0)
        throw new ArgumentException("значение maxThreads должно быть больше нуля");

      debugLog = new DebugLog("JobScheduler", log);
      this.maxThreads = maxThreads;
      this.log = log;
      queueJobs = new Queue<Job>(this.maxThreads);

      executeTimer = new TimerEx(ExecuteHandler, null, uint.MaxValue, uint.MaxValue);

      // Загразка должна случаться только по минутам, так как задания сравнивают время с точностью до минут
      DateTime utcNow = DateTime.UtcNow;
      TimeSpan firstDueTime = Utils.TruncSeconds(utcNow) + SchedulerInterval - utcNow;
      schedulerTimer = new TimerEx(SchedulerHandler, null, firstDueTime, InfiniteInterval);
      debugLog.Print("firstDueTime = {0}", firstDueTime);
    }

    ~JobScheduler()
    {
      DisposeCore();
    }

    /// <summary>
    /// Число заданий.
    /// </summary>
    public int Count
    {
      get
      {
        lock (syncJobs)
          return jobs.Count;
      }
    }

    /// <summary>
    /// Максимально число потоков в пуле.
    /// </summary>
    public int MaxThreads
    {
      get { return maxThreads; }
    }

    /// <summary>
    /// Освобождение занимаемых ресурсов.
    /// </summary>
    public void Dispose()
    {
      DisposeCore();
      GC.SuppressFinalize(this);
    }

    #region Методы управления

    /// <summary>
    /// Добавляет новое задания в коллекцию.
    /// </summary>
    public void Add(Job newJob)
    {
      if (newJob == null)
        throw new ArgumentNullException("newJob");

      lock (syncJobs)
      {
        if (jobs.Contains(newJob))
          return;
        newJob.ResetStates();
        newJob.InitNextExecuteTimeInternal();
        jobs.Add(newJob);

        debugLog.Print("Добавлено задание");
      }
    }

    /// <summary>
    /// Удаляет задания из коллекции.
    /// </summary>
    public void Remove(Job jobForRemove)
    {
      if (jobForRemove == null)
        throw new ArgumentNullException("jobForRemove");

      lock (syncJobs)
      {
        if (!jobs.Contains(jobForRemove))
          return;

        jobForRemove.Frozen = true;
        jobs.Remove(jobForRemove);
        lock (syncThreads)
        {
          Queue<Job> tempQueueJobs = new Queue<Job>(queueJobs);
          queueJobs.Clear();
          foreach (Job job in tempQueueJobs)
          {
            if (!ReferenceEquals(job, jobForRemove))
              queueJobs.Enqueue(job);
          }
        }

        debugLog.Print("Удалено задание");
      }
    }

    /// <summary>
    /// Выполняет потребованое принудительное выполнение задания.
    /// </summary>
    /// <remarks>
    /// Задание может оказаться исключенным из пула (например после вызова Job.Process).
    /// В этом случай оно в любом случае выполняется. Управление возвращается после выполнения или возникновения исключения.
    /// </remarks>
    public JobForceResult ForceExecute(Job job, object state)
    {
      return ForceExecute(job, state, TimeSpan.FromMilliseconds(-1));
    }

    /// <summary>
    /// Выполняет потребованое принудительное выполнение задания.
    /// </summary>
    /// <remarks>
    /// Задание может оказаться исключенным из пула (например после вызова Job.Process).
    /// В этом случай оно в любом случае выполняется. Управление возвращается после выполнения или возникновения исключения.
    /// </remarks>
    public JobForceResult ForceExecute(Job job, object state, TimeSpan timeout)
    {
      if (job == null)
        throw new ArgumentNullException("job");

      lock (syncJobs)
      {
        if (!jobs.Contains(job))
          throw new ArgumentException("Задание не существует", "job");
      }

      debugLog.Print("ForceExecute");

      return job.Force(state, timeout);
    }

    #endregion

    #region Закрытые методы

    /// <summary>
    /// Обработчик SchedulerTimer.
    /// </summary>
    private void SchedulerHandler(object state)
    {
      if (!Monitor.TryEnter(syncScheduler))
      {
        debugLog.Print("SchedulerHandler - syncScheduler is locked ");
        return;
      }

      DateTime now = DateTime.UtcNow;
      debugLog.Print("SchedulerHandler - now: {0} (UTC: {1})", now.ToLocalTime(), now);

      try
      {
        try
        {
          if (!ScheduleHotJobs(Utils.TruncSeconds(now)))
            StopDownTimeThreads(now);
        }
        catch (Exception ex)
        {
          debugLog.PrintException(ex);
        }
      }
      finally
      {
        DateTime nextTime = Utils.TruncSeconds(now) + SchedulerInterval;
        DateTime utcNow = DateTime.UtcNow;
        TimeSpan dueTime = nextTime > utcNow ? nextTime - utcNow : TimeSpan.Zero;
        Monitor.Exit(syncScheduler);
        schedulerTimer.Change(dueTime, InfiniteInterval);
        debugLog.Print("SchedulerHandler - exit (next dueTime: {0})", dueTime);
      }
    }

    /// <summary>
    /// Ставит в очередь задания для выполнения и ервращет признак того, что задания выполнялись.
    /// </summary>
    private bool ScheduleHotJobs(DateTime now)
    {
      bool jobsScheduled;
      lock (syncJobs)
      {
        debugLog.Print("ScheduleHotJobs - число заданий: {0}", jobs.Count);
        if (jobs.Count ==0)
          return false;

        List<Job> hotJobs = new List<Job>();
        foreach (Job job in jobs)
        {
          if (job.IsHotJob(now))
            hotJobs.Add(job);
        }

        jobsScheduled = hotJobs.Count != 0;
        if (jobsScheduled)
        {
          debugLog.Print("Заданий добавлено в очередь выполнения: {0}", hotJobs.Count);
          lock (syncThreads)
          {
            StartExecuteTimer();
            foreach (Job job in hotJobs)
            {
              job.SetInQueue();
              queueJobs.Enqueue(job);
            }
          }
        }
      }

      return jobsScheduled;
    }

    /// <summary>
    /// Останавливает потоки бездельники.
    /// </summary>
    private void StopDownTimeThreads(DateTime now)
    {
      lock (syncThreads)
      {
        List<JobThread> downTimeThreads = threads.FindAll(
          delegate(JobThread t)
          {
            return !t.IsHaveJob && (now - t.LastUseTime >= DownTimeInterval);
          });
        debugLog.Print("Потоков бездельников: {0}", downTimeThreads.Count);
        foreach (JobThread t in downTimeThreads)
          t.Stop();
        foreach (JobThread t in downTimeThreads)
        {
          t.Dispose();
          threads.Remove(t);
        }

        if ((threads.Count == 0) && (queueJobs.Count == 0))
          StopExecuteTimer();
      }
    }

    /// <summary>
    /// Обработчик ExecuteTimer.
    /// </summary>
    private void ExecuteHandler(object state)
    {
      if (!Monitor.TryEnter(syncThreads))
      {
        debugLog.Print("ExecuteHandler - syncThreads is locked");
        return;
      }
      debugLog.Print("ExecuteHandler - заданий в очереди: {0}", queueJobs.Count);
      try
      {
        while (queueJobs.Count != 0)
        {
          JobThread freeThread = threads.Find(delegate(JobThread jt) { return !jt.IsHaveJob; });
          debugLog.Print("ExecuteHandler - свободных потоков {0}", (freeThread == null ? "нет" : "есть"));
          if (freeThread == null)
          {
            if (threads.Count >= maxThreads)
            {
              debugLog.Print("ExecuteHandler - не могу создать дополнительный поток для выполнения, число работающих потоков: {0}, буду ждать", threads.Count);
              Thread.Sleep(1);
              break;
            }
            debugLog.Print("ExecuteHandler - создаю поток");
            freeThread = new JobThread(log, threads.Count + 1);
            threads.Add(freeThread);
          }
          debugLog.Print("ExecuteHandler - даю задание потоку выполнения");
          freeThread.ExecuteJob(queueJobs.Dequeue());
        }
      }
      catch (Exception ex)
      {
        debugLog.PrintException(ex);
      }
      finally
      {
        if (queueJobs.Count == 0)
          StopExecuteTimer();
        debugLog.Print("ExecuteHandler - exit");
        Monitor.Exit(syncThreads);
      }
    }

    /// <summary>
    /// Запускает ExecuteTimer если он не запущен.
    /// </summary>
    private void StartExecuteTimer()
    {
      if (isExecuteTimerStarted)
        return;

      isExecuteTimerStarted = true;
      executeTimer.Change(TimeSpan.Zero, ExecuteInterval);
      debugLog.Print("ExecuteTimer включен");
    }

    /// <summary>
    /// Останавливает ExecuteTimer если он не остановлен.
    /// </summary>
    private void StopExecuteTimer()
    {
      if (!isExecuteTimerStarted)
        return;

      isExecuteTimerStarted = false;
      executeTimer.Change(-1, -1);
      debugLog.Print("ExecuteTimer выключен");
    }

    /// <summary>
    /// Выгружает ресурсы.
    /// </summary>
    private void DisposeCore()
    {
      if (disposed)
        return;

      lock (syncScheduler)
      {
        schedulerTimer.Change(-1, -1);

        lock (syncJobs)
        {
          lock (syncThreads)
          {
            StopExecuteTimer();
            foreach (JobThread thread in threads)
              thread.Stop();
            foreach (JobThread thread in threads)
              thread.Dispose();
            executeTimer.Dispose();
            schedulerTimer.Dispose();
            queueJobs.Clear();
            foreach (Job job in jobs)
              job.Dispose();
            jobs.Clear();
          }
        }
        disposed = true;
      }
    }

    #endregion
  }
}
