using System;
using System.Collections.Generic;
using System.Threading;

namespace GaldaTix.Utils.Threading
{
  /// <summary>
  /// Таймер для выполнения задач.
  /// </summary>
  /// Класс реализован на подобии класса TimerQueueTimer http://referencesource.microsoft.com/#mscorlib/system/threading/timer.cs
  /// В реализации System.Threading.Timer каждый таймер использует один поток из пула. Даже для ожидания.
  /// В рефлекции для таймеров не нашел методов, которые могли бы вернуть состояние таймера.
  /// Ресурсы освобождаются, таймеры останавливаются и тд. при выгрузке домена. Быть может не работает для запущенных таймеров в WCF сервисах... Утечки возможны.
  public sealed class TimerEx : IDisposable
  {
    /// <summary>
    /// Таймер.
    /// </summary>
    private static readonly TimerBase TimerBaseInstance = TimerBase.Instance;

    /// <summary>
    /// Признак бесконечного интервала времени в тиках.
    /// </summary>
    private const uint InfiniteTicks = uint.MaxValue;

    /// <summary>
    /// Был ли освобожден объект.
    /// </summary>
    private bool disposed;

    /// <summary>
    /// Функция обработки таймера.
    /// </summary>
    private readonly TimerCallback callback;

    /// <summary>
    /// Состояния передаваеме в функцию обработки таймера.
    /// </summary>
    private readonly object state;

    /// <summary>
    /// Тиков на срабатывания таймера.
    /// </summary>
    private uint fireTicks;

    /// <summary>
    /// Тиков до первого срабатывания по истечению которых таймер сработает первый раз.
    /// </summary>
    private uint dueTimeTicks;

    /// <summary>
    /// Период с которым срабатывает таймер / Признак одиночного срабатывания (0 или INFINITY)/
    /// </summary>
    private uint periodTicks;

    /// <summary>
    /// Активен ли таймер.
    /// </summary>
    private bool active;

    /// <summary>
    /// Конструктор.
    /// </summary>
    public TimerEx(TimerCallback callback, object state, TimeSpan dueTime, TimeSpan period)
      : this(callback, state, (uint)dueTime.TotalMilliseconds, (uint)period.TotalMilliseconds)
    { }

    /// <summary>
    /// Конструктор.
    /// </summary>
    public TimerEx(TimerCallback callback, object state=null, uint dueTimeTicks = InfiniteTicks, uint periodTicks = InfiniteTicks)
    {
      this.callback = callback;
      this.state = state;
      this.dueTimeTicks = dueTimeTicks;
      this.periodTicks = periodTicks;
      TimerBaseInstance.Add(this);
    }

    /// <summary>
    /// Деструктор.
    /// </summary>
    ~TimerEx()
    {
      DisposeCore();
    }

    /// <summary>
    /// Обновляет таймер.
    /// </summary>
    /// <param name="dueTime"> Тиков до первого срабатывания по истечению которых таймер сработает первый раз.</param>
    ///  <param name="period"> Период с которым срабатывает таймер. Если значение параметра equals 0 то таймер будет сработать одни раз.</param>
    public void Change(TimeSpan dueTime, TimeSpan period)
    {
      Change((uint)dueTime.TotalMilliseconds, (uint)period.TotalMilliseconds);
    }

    /// <summary>
    /// Обновляет таймер.
    /// </summary>
    /// <param name="dueTime"> Тиков до первого срабатывания по истечению которых таймер сработает первый раз.</param>
    ///  <param name="period"> Период с которым срабатывает таймер. Если значение параметра equals 0 то таймер будет сработать одни раз.</param>
    public void Change(int dueTime, int period)
    {
      Change((uint)dueTime, (uint)period);
    }

    /// <summary>
    /// Обновляет таймер.
    /// </summary>
    /// <param name="dueTime"> Тиков до первого срабатывания по истечению которых таймер сработает первый раз.</param>
    ///  <param name="period"> Период с которым срабатывает таймер. Если значение параметра equals 0 то таймер будет сработать одни раз.</param>
    public void Change(uint dueTime, uint period)
    {
      TimerBaseInstance.Change(this, dueTime, period);
    }

    /// <summary>
    /// Освобождает ресурсы.
    /// </summary>
    public void Dispose()
    {
      DisposeCore();
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Освобождает ресурсы.
    /// </summary>
    private void DisposeCore()
    {
      if (disposed)
        return;

      TimerBaseInstance.Remove(this);
      disposed = true;
    }


    /// <summary>
    /// Специальный класс для синхронизации работы таймеров.
    /// </summary>
    /// <remarks>
    /// Данный класс реализует Singleton.
    /// </remarks>
    private sealed class TimerBase
    {
      /// <summary>
      /// Объект синхронизации доступа к свойству Instance.
      /// </summary>
      private static readonly object SyncInstance = new object();

      /// <summary>
      /// Экзепляр класса.
      /// </summary>
      private static TimerBase instance;

      /// <summary>
      /// События ожидания.
      /// </summary>
      private readonly WaitHandle[] waitableEvents;

      /// <summary>
      /// Поток для выполнения таймеров.
      /// </summary>
      private readonly Thread thread;

      /// <summary>
      /// Тики последнего выполнения.
      /// </summary>
      private uint lastTick;

      /// <summary>
      /// Тики интервала до следующего выполнения.
      /// </summary>
      private uint nextInterval;

      /// <summary>
      /// Событие сигнализирующее выгрузку приложения.
      /// </summary>
      private readonly ManualResetEvent stopEvent = new ManualResetEvent(false);


      /// <summary>
      /// Событие добавления таймера.
      /// </summary>
      private readonly ManualResetEvent newTimerEvent = new ManualResetEvent(false);

      /// <summary>
      /// Текущие тики.
      /// </summary>
      private uint currentTime;

      /// <summary>
      /// Коллекция активных таймеров.
      /// </summary>
      private readonly List<TimerEx> activeTimers = new List<TimerEx>();

      /// <summary>
      /// Коллекция неактивных таймеров.
      /// </summary>
      private readonly List<TimerEx> inactiveTimers = new List<TimerEx>();

      /// <summary>
      /// Коллекция неактивных таймеров, полученных в результате обработки
      /// текущей активной коллекции активных таймеров.
      /// </summary>
      private readonly List<TimerEx> newInactiveTimers = new List<TimerEx>();

      /// <summary>
      /// Объект синхронизации доступа к данным класса.
      /// </summary>
      private readonly object syncRoot = new object();

      /// <summary>
      /// Конструктор.
      /// </summary>
      private TimerBase()
      {
        // Уведомление об выгрузки домена приложения
        AppDomain.CurrentDomain.DomainUnload += delegate { stopEvent.Set(); };
        waitableEvents = new WaitHandle[] { stopEvent, newTimerEvent };
        nextInterval = InfiniteTicks;

        thread = new Thread(ThreadBody) {Priority = ThreadPriority.Highest, Name = "TimerEx", IsBackground = true};
        thread.Start();
      }

      /// <summary>
      /// Возвращает экземпляр класса.
      /// </summary>
      public static TimerBase Instance
      {
        get
        {
          if (instance == null)
          {
            lock (SyncInstance)
              if (instance == null)
                instance = new TimerBase();
          }
          return instance;
        }
      }

      /// <summary>
      /// Добавляет таймер.
      /// </summary>
      /// <param name="timer">Таймер.</param>
      public void Add(TimerEx timer)
      {
        lock (syncRoot)
        {
          timer.active = (timer.dueTimeTicks != InfiniteTicks);
          timer.fireTicks = timer.dueTimeTicks + UnsafeNativeMethods.GetTickCount();

          if (timer.active)
          {
            newTimerEvent.Set();
            activeTimers.Add(timer);
          }
          else
            inactiveTimers.Add(timer);
        }
      }

      /// <summary>
      /// Удаляет таймер.
      /// </summary>
      /// <param name="timer">Таймер.</param>
      public void Remove(TimerEx timer)
      {
        lock (syncRoot)
        {
          activeTimers.Remove(timer);
          inactiveTimers.Remove(timer);
        }
      }

      /// <summary>
      /// Обновляет таймер.
      /// </summary>
      /// <param name="timer">Таймер.</param>
      /// <param name="dueTimeTicks"> Тиков до первого срабатывания по истечению которых таймер сработает первый раз.</param>
      ///  <param name="periodTicks"> Период с которым срабатывает таймер. Если значение параметра equals 0 то таймер будет сработать одни раз.</param>
      public void Change(TimerEx timer, uint dueTimeTicks, uint periodTicks)
      {
        lock (syncRoot)
        {
          timer.dueTimeTicks = dueTimeTicks;
          timer.periodTicks = periodTicks;
          timer.fireTicks = timer.dueTimeTicks + UnsafeNativeMethods.GetTickCount();
          timer.active = (timer.dueTimeTicks != InfiniteTicks);
          if (timer.active)
          {
            newTimerEvent.Set();
            int index = inactiveTimers.IndexOf(timer);
            if (index != -1)
            {
              inactiveTimers.RemoveAt(index);
              activeTimers.Add(timer);
            }
          }
          else
          {
            int index = activeTimers.IndexOf(timer);
            if (index != -1)
            {
              activeTimers.RemoveAt(index);
              inactiveTimers.Add(timer);
            }
          }
        }
      }


      /// <summary>
      /// Функция потока таймеров.
      /// </summary>
      /// <param name="state"> Состояния потока.</param>
      private void ThreadBody(object state)
      {
        int index;
        while ((index = WaitHandle.WaitAny(waitableEvents, (int)nextInterval)) != 0)
        {
          lock (syncRoot)
          {
            newTimerEvent.Reset();
            nextInterval = InfiniteTicks;
            currentTime = UnsafeNativeMethods.GetTickCount();
            newInactiveTimers.Clear();
            for (int i = 0; i < activeTimers.Count; i++)
              ExecuteTimer(activeTimers[i]);
            lastTick = currentTime;

            // Таймеры которые изменили свое состояние с активного на неактивное переместим в свою коллекцию
            for (int i = 0; i < newInactiveTimers.Count; i++)
            {
              activeTimers.Remove(newInactiveTimers[i]);
              inactiveTimers.Add(newInactiveTimers[i]);
            }
          }
        }
      }

      /// <summary>
      /// Выполняет таймер.
      /// </summary>
      /// <param name="timer">Таймер.</param>
      private void ExecuteTimer(TimerEx timer)
      {
        if (TimeExpired(lastTick, currentTime, timer.fireTicks))
        {
          timer.active = (timer.periodTicks != 0) && (timer.periodTicks != InfiniteTicks);

          // Отслеживаем новые неактивные таймеры
          if (!timer.active)
            newInactiveTimers.Add(timer);


          // Запустим обработчик в отдельном потоке из пула
          ThreadPool.QueueUserWorkItem(delegate
          {
            try
            {
              timer.callback(timer.state);
            }
            catch
            {}
          });

          timer.fireTicks = currentTime + (uint)(timer.active ? timer.periodTicks : 0);
          if (timer.active && (nextInterval > timer.periodTicks))
            nextInterval = timer.periodTicks;
        }
        else
        {
          uint ticks = TimeInterval(timer.fireTicks, currentTime);
          if (ticks < nextInterval)
            nextInterval = ticks;
        }

        nextInterval = ((int)nextInterval >= 0) ? nextInterval : InfiniteTicks;
      }

      /// <summary>
      /// Признак того, что определенное время истекло.
      /// </summary>
      /// <param name="last">Время их которого будем считать истекло.</param>
      /// <param name="now">Текущее время.</param>
      /// <param name="duetime">Время для сравнения.</param>
      /// <returns> Истина если в случае если время для сравнения истекло. </returns>
      private static bool TimeExpired(uint last, uint now, uint duetime)
      {
        if (last > now)
          return ((duetime >= last)
                  || ((duetime <= now)));
        return ((duetime <= now)
                && (duetime >= last));
      }

      /// <summary>
      /// Возвращает интервал в тиках между двумя тиками.
      /// </summary>
      /// <param name="end">Второй тик.</param>
      /// <param name="start">Первый тик.</param>
      /// <returns>Переделы в тиках.</returns>
      private static uint TimeInterval(uint end, uint start)
      {
        // Возможен переход тиков за границу uint.MaxValue
        return (end <= start) ? (InfiniteTicks - start + end + 1) : (end - start);
      }
    }
  }
}
