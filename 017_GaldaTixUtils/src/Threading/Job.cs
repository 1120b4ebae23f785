using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Text;
using System.Threading;
using GaldaTix.Utils.Logging;

namespace GaldaTix.Utils.Threading
{
  /// <summary>
  /// Задание.
  /// </summary>
  public abstract class Job : IDisposable
  {
    #region Биты статуса

    /// <summary>
    /// Метод Execute работает.
    /// </summary>
    private const int ExecutingBit = 1;

    /// <summary>
    /// Задание находится в очереди на выполнение.
    /// </summary>
    private const int InQueueBit = 2;

    /// <summary>
    /// Задание заморожено (нельзя выполнить).
    /// </summary>
    private const int FrozenBit = 4;

    /// <summary>
    /// Принудительное спонтанное выполнение.
    /// </summary>
    private const int IsForcedBit = 8;

    /// <summary>
    /// Все биты статуса.
    /// </summary>
    private const int AllBits = ExecutingBit | InQueueBit | FrozenBit | IsForcedBit;

    #endregion

    /// <summary>
    /// Первоначальная задержка старта задания.
    /// </summary>
    private static readonly TimeSpan FirstStartDelay = TimeSpan.FromMinutes(1);

    /// <summary>
    /// Где хранится состояние.
    /// </summary>
    private BitVector32 states;
    private readonly object syncStates = new object();
    private readonly object syncForce = new object();
    private readonly DebugLog debugLog;

    /// <summary>
    /// Следующее время выполнения задания.
    /// </summary>
    public abstract DateTime NextExecuteTime { get; }

    #region Statics

    private static readonly Dictionary<JobState, string> JobStateToStringMap;

    static Job()
    {
      JobStateToStringMap = new Dictionary<JobState, string>();
      foreach (JobState state in Enum.GetValues(typeof(JobState)))
        JobStateToStringMap.Add(state, Enum.GetName(typeof(JobState), state));
    }

    #endregion

    /// <summary>
    /// Выполнить задание.
    /// </summary>
    protected abstract void Execute();

    /// <summary>
    /// Обновить следующее время запуска задания.
    /// </summary>
    protected abstract void UpdateNextExecuteTime(DateTime utcNow);

    /// <summary>
    /// Первоначальное задание следующего времени выполнения.
    /// </summary>
    protected abstract void InitNextExecuteTime(DateTime utcNow);

    #region Конструкторы

    /// <summary>
    /// Конструктор.
    /// </summary>
    protected Job() : this(new NullLog())
    {}

    /// <summary>
    /// Конструктор.
    /// </summary>
    /// <param name="log">Журнал.</param>
    protected Job(ILog log)
    {
      debugLog = new DebugLog("Job", log);
    }

    #endregion

    #region Свойства

    /// <summary>
    /// Идет процесс выполнения задания.
    /// </summary>
    public bool Executing
    {
      get { return GetState(ExecutingBit); }
    }

    /// <summary>
    /// Задание замороженно.
    /// </summary>
    public bool Frozen
    {
      get { return GetState(FrozenBit); }
      set { SetState(FrozenBit, value); }
    }

    /// <summary>
    /// Находится в очереди на выполнение.
    /// </summary>
    public bool InQueue
    {
      get { return GetState(InQueueBit); }
    }

    /// <summary>
    /// Потребовано ли принудительное выполнение задания.
    /// </summary>
    public bool IsForced
    {
      get { return GetState(IsForcedBit); }
    }

    #endregion

    #region internal методы

    /// <summary>
    /// Устанавливает начало выполнения задания.
    /// </summary>
    internal void BeginExecute()
    {
      lock (syncStates)
      {
        debugLog.Print("BeginExecute");
        SetState(InQueueBit, false);
        SetState(ExecutingBit, true);
      }
    }

    /// <summary>
    /// Устанавливает конец выполния задания.
    /// </summary>
    internal void EndExecute()
    {
      lock (syncStates)
      {
        debugLog.Print("EndExecute");
        SetState(ExecutingBit, false);
      }
    }

    /// <summary>
    /// Ставит в состояние очередь на выполнение. 
    /// Вызывается в ExecuteScheduler при добавление задания в очередь.
    /// </summary>
    internal void SetInQueue()
    {
      lock (syncStates)
      {
        debugLog.Print("SetInQueue");
        SetState(InQueueBit, true);
      }
    }

    /// <summary>
    /// Сбрасывает все биты состояний. Вызывается в ExecuteScheduler при добавлении в него задания.
    /// </summary>
    internal void ResetStates()
    {
      lock (syncStates)
      {
        SetState(AllBits, false);
      }
    }

    #endregion
    #region private методы

    /// <summary>
    /// Чтение битов состояний.
    /// </summary>
    private bool GetState(int stateBit)
    {
      lock (syncStates)
      {
        LogGetState(stateBit);
        return states[stateBit];
      }
    }

    /// <summary>
    /// Установка битов состояний.
    /// </summary>
    private void SetState(int statBit, bool value)
    {
      lock (syncStates)
      {
        LogSetState(statBit, value);
        states[statBit] = value;
      }
    }

    /// <summary>
    /// Освободить ресурсы.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Деструктор.
    /// </summary>
    ~Job()
    {
      Dispose(false);
    }

    /// <summary>
    /// Если время выполнить - вернет истину.
    /// </summary>
    internal bool IsHotJob(DateTime now)
    {
      lock (syncStates)
      {
        // Если задание занят - выходим сразу
        if (Executing || InQueue || Frozen)
        {
          debugLog.Print("IsHotJob: false, флаги");
          return false;
        }

        // Если задание в режиме принудительного выполнения - выходим сразу
        if (IsForced)
        {
          debugLog.Print("IsHotJob: true, forced");
          return true;
        }

        DateTime scheduledTime;

        // Проверить таймер на возможную просрочку и корректировать его
        do
        {
          try
          {
            scheduledTime = Utils.TruncSeconds(NextExecuteTime);
          }
          catch (Exception ex)
          {
            debugLog.PrintException(ex, "IsHotJob: false, Исключение в NextExecuteTime");
            return false; // любое исключение заставляет нас просто таскать задачу на каждом цикле: не порядок
          }

          if (scheduledTime >= now)
            break;
          debugLog.Print("IsHotJob: обновляю следующее время выполнения");
        } while (SafeUpdateNextExecuteTime(now));
        
        if (scheduledTime < now)
        {
          debugLog.Print("IsHotJob: false, SafeUpdateNextExecuteTime вернула false");
          return false;
        }

        bool result = (scheduledTime == now);
        debugLog.Print("IsHotJob: {0}, сравнение времени {1} == {2} (время в UTC)", result, scheduledTime, now);
        return result;
      }
    }

    /// <summary>
    /// Обертка над execute.
    /// </summary>
    internal void ExecuteInternal()
    {
      bool isForced = IsForced;
      try
      {
        debugLog.Print("ExecuteInternal, вызов this.Execute meForced = {0}", isForced);
        Execute();
      }
#pragma warning disable 168
      catch (ThreadAbortException ex)
#pragma warning restore 168
      {
        System.Threading.Thread.ResetAbort();
        debugLog.Print("ExecuteInternal, исключение в this.Execute");
        SafeOnException(ex);
      }
      catch (Exception ex)
      {
        debugLog.Print("ExecuteInternal, исключение в this.Execute");
        SafeOnException(ex);
      }
      finally
      {
        if (isForced)
        {
          debugLog.Print("ExecuteInternal, IsForced = false");
          SetState(IsForcedBit, false);
        }
        SafeUpdateNextExecuteTime(DateTime.UtcNow);
      }
    }

    /// <summary>
    /// Обновление следующего времени запуска задания(защищенное).
    /// </summary>
    private bool SafeUpdateNextExecuteTime(DateTime utcNow)
    {
      try
      {
        UpdateNextExecuteTime(utcNow);
      }
      catch (Exception ex)
      {
        debugLog.PrintException(ex, "UpdateNextExecuteTime");
        return false;
      }
      return true;
    }

    /// <summary>
    /// Требванное принудительное выполнение.
    /// </summary>
    internal JobForceResult Force(object @params, TimeSpan timeout)
    {
      if (!Monitor.TryEnter(syncForce, timeout))
        return JobForceResult.AllreadyForce;
      try
      {
        try
        {
          debugLog.Print("Force, Frozen = true");
          SetState(FrozenBit, true);

          debugLog.Print("Force, Жду конец выполнения задания");
          Utils.WaitLoop(() => Executing, timeout);

          if (Executing)
          {
            debugLog.Print("Force, Жду конец выполнения задания, результат = таймаут");
            return JobForceResult.TimeoutExecute;
          }
          debugLog.Print("Force, Жду конец выполнения задания, результат = ОК");

          SetForceParams(@params);

          debugLog.Print("Force, IsForced = true");
          SetState(IsForcedBit, true);
        }
        finally
        {
          debugLog.Print("Force, Frozen = false");
          SetState(FrozenBit, false);
        }

        debugLog.Print("Force, Жду конец выполнения задания (IsForced=true)");
        Utils.WaitLoop(() => GetState(IsForcedBit), timeout);
        // если задание так и не выполнилось - сбрасываем режим принудительного выполнения дабы задание работало в штатном режиме
        if (GetState(IsForcedBit))
        {
          debugLog.Print("Force, Жду конец выполнения задания (IsForced=true), результат = таймаут, IsForced теперь = false");
          SetState(IsForcedBit, false);
          return JobForceResult.TimeoutExecute;
        }
        debugLog.Print("Force, Жду конец выполнения задания (IsForced=true), результат = ОК");

        return JobForceResult.Successful;
      }
      catch (Exception ex)
      {
        SafeOnException(ex);
        return JobForceResult.Error;
      }
      finally
      {
        // IsForced на всякий случай сбрасывается всегда
        debugLog.Print("Force, Frozen = false");
        SetState(IsForcedBit, false);
        Monitor.Exit(syncForce);
      }
    }

    internal void InitNextExecuteTimeInternal()
    {
      InitNextExecuteTime(DateTime.UtcNow + FirstStartDelay);
    }

    private void SafeOnException(Exception exception)
    {
      try
      {
        OnException(exception);
      }
      catch
      {}
    }

    #endregion

    #region Протоколирование

    private static void LogStateValue(StringBuilder sb, string stateName, bool value)
    {
      sb.AppendFormat("{0} = {1}", stateName, value).AppendLine();
    }

    /// <summary>
    /// Записать чтение состояния.
    /// </summary>
    private void LogGetState(int stateBits)
    {
      if ((stateBits & IsForcedBit) == IsForcedBit)
        return;  // IsForced постоянно читается и писать в журнал - бессмысленно

      StringBuilder sb = new StringBuilder();
      sb.AppendLine("Чтение состояния");
      if ((stateBits & ExecutingBit) == ExecutingBit)
        LogStateValue(sb, "ExecutingBit", states[stateBits]);
      else if ((stateBits & InQueueBit) == InQueueBit)
        LogStateValue(sb, "InQueueBit", states[stateBits]);
      else if ((stateBits & FrozenBit) == FrozenBit)
        LogStateValue(sb, "FrozenBit", states[stateBits]);
      else if ((stateBits & IsForcedBit) == IsForcedBit)
        LogStateValue(sb, "IsForcedBit", states[stateBits]);
      debugLog.Print(sb.ToString());
    }

    /// <summary>
    /// Записать установку состояния.
    /// </summary>
    private void LogSetState(int stateBits, bool newValue)
    {
      StringBuilder sb = new StringBuilder();
      sb.AppendLine("Запись состояний");
      if ((stateBits & ExecutingBit) == ExecutingBit)
        LogStateValue(sb, "ExecutingBit", states[stateBits]);
      if ((stateBits & InQueueBit) == InQueueBit)
        LogStateValue(sb, "InQueueBit", states[stateBits]);
      if ((stateBits & FrozenBit) == FrozenBit)
        LogStateValue(sb, "FrozenBit", states[stateBits]);
      if ((stateBits & IsForcedBit) == IsForcedBit)
        LogStateValue(sb, "IsForcedBit", states[stateBits]);
      sb.AppendFormat("Новое значение: {0}", newValue).AppendLine();
      debugLog.Print(sb.ToString());
    }

    #endregion

    #region protected методы

    /// <summary>
    /// Вызывается если в выполении задания возникло исключение.
    /// </summary>
    protected virtual void OnException(Exception exception)
    {}

    /// <summary>
    /// Вызывается перед выполнением принудительного спонтанного выполнения для
    /// установки параметров. При этом гарантируется, что задание в текущий
    /// момент не выполняется.
    /// </summary>
    protected virtual void SetForceParams(object @params)
    {}

    /// <summary>
    /// Освобождение ресурсов.
    /// </summary>
    protected virtual void Dispose( bool disposing )
    {
    }

    #endregion
  }
}
