using System;
using System.Threading;
using GaldaTix.Utils.Logging;

namespace GaldaTix.Utils.Threading
{
  /// <summary>
  /// Поток выполнения заданий.
  /// </summary>
  internal sealed class JobThread : IDisposable
  {
    /// <summary>
    /// Время отведенное для выполнения задани после возникновения события сигнализирующего окончание работы JobThread.
    /// </summary>
    private static readonly TimeSpan JoinTimeout = TimeSpan.FromSeconds(30);

    /// <summary>
    /// Был ли освобожден объект.
    /// </summary>
    private bool disposed;

    /// <summary>
    /// Отладочный вывод в журнал.
    /// </summary>
    private readonly DebugLog debugLog;

    /// <summary>
    /// Исполняющий поток.
    /// </summary>
    private readonly Thread executeThread;

    /// <summary>
    /// Задание для выполнения.
    /// </summary>
    private Job jobForExecute;

    /// <summary>
    ///  Событие отмены.
    /// </summary>
    private readonly ManualResetEvent stopEvent = new ManualResetEvent(false);

    /// <summary>
    /// Событие появления задания для выполнения.
    /// </summary>
    private readonly ManualResetEvent haveJob = new ManualResetEvent(false);

    /// <summary>
    /// Конструктор.
    /// </summary>
    public JobThread(ILog log, int id)
    {
      string debugName = string.Format("JobThread - {0}", id);
      debugLog = new DebugLog(debugName, log);
      executeThread = new Thread(JobExecuteThread) {Name = debugName};
      executeThread.Start();
    }

    /// <summary>
    /// Деструктор.
    /// </summary>
    ~JobThread()
    {
      DisposeCore();
    }

    /// <summary>
    /// Имеется ли задания для выполнения.
    /// </summary>
    public bool IsHaveJob
    {
      get
      {
        return haveJob.WaitOne(0, false);
      }
    }

    /// <summary>
    /// Время последнего использования.
    /// </summary>
    public DateTime LastUseTime { get; private set; }

    /// <summary>
    /// Останавивает выполнение потока.
    /// </summary>
    public void Stop()
    {
      if (!disposed)
        stopEvent.Set();
    }


    /// <summary>
    /// Выполняет задание.
    /// </summary>
    public void ExecuteJob(Job job)
    {
      jobForExecute = job;
      jobForExecute.BeginExecute();
      debugLog.Print("Сигнал потоку есть задание");
      haveJob.Set();
    }

    /// <summary>
    /// Освобождение ресурсов.
    /// </summary>
    public void Dispose()
    {
      DisposeCore();
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Функция потока выполнения заданий.
    /// </summary>
    private void JobExecuteThread()
    {
      ManualResetEvent[] events = new[] {stopEvent, haveJob};
      while (true)
      {
        // Ждем событие
        int index = WaitHandle.WaitAny(events);

        // Событие остановки потока
        if (index == 0)
          break;

        if (index == 1)
        {
          try
          {
            // нужна, если выполнение задания вызвало отстановку сервиса
            // но тогда нужно вызвать WaitOAny еще раз, чтобы в след. раз обработалось stopEvent
            if ((jobForExecute != null) && !jobForExecute.Frozen)
            {
              debugLog.Print("Выполняю задание");
              jobForExecute.ExecuteInternal();
              debugLog.Print("Задание выполнено успешно");
            }
          }
#pragma warning disable 168
          catch (ThreadAbortException ex)
#pragma warning restore 168
          {
            Thread.ResetAbort();
            debugLog.PrintException(ex);
          }
          catch (Exception ex)
          {
            debugLog.PrintException(ex);
          }
          finally
          {
            if (jobForExecute != null)
              jobForExecute.EndExecute();
            jobForExecute = null;
            LastUseTime = DateTime.UtcNow;
            haveJob.Reset();

            debugLog.Print("Жду новое задание");
          }
        }
      }
    }

    /// <summary>
    /// Освобождение ресурсов.
    /// </summary>
    private void DisposeCore()
    {
      if (disposed)
        return;
      debugLog.Print("DisposeCore");

      stopEvent.Set();
      if (executeThread.Join(JoinTimeout))
      {
        haveJob.Close();
        stopEvent.Close();
      }

      disposed = true;
    }
  }
}
