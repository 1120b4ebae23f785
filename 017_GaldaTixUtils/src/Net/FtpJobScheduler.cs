/*
 * Runs queued FTP jobs on a pool of at most maxThreads dedicated threads. A one-second timer
 * dispatches queued jobs to idle threads, creating threads up to the limit. On a tick that finds
 * the queue empty, it disposes threads that have been idle for 30 seconds or more. Each FtpThread
 * passes its stop event to its job, so disposing the thread shows up as cancellation.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace GaldaTix.Utils.Net
{
    /// <summary>
    /// Класс заданий FTP.
    /// </summary>
    internal sealed class FtpJobScheduler : IDisposable
    {
        private readonly object syncJobs = new object();
        private readonly object syncScheduler = new object();
        private readonly ManualResetEvent stopWorkEvents = new ManualResetEvent(false);
        private readonly Queue<FtpJob> jobs = new Queue<FtpJob>();
        private readonly List<FtpThread> threads = new List<FtpThread>();
        private readonly Timer schedulerTimer;
        private readonly int maxThreads;
        private bool disposed;

        private const int DefaultMaxThreads = 5;
        private const int TickScheduleInterval = 1000;

        private static readonly TimeSpan MaxDownTime = TimeSpan.FromSeconds(30);

        public FtpJobScheduler() :
            this(DefaultMaxThreads)
        {
        }

        public FtpJobScheduler(int maxThreads)
        {
            this.maxThreads = maxThreads;
            schedulerTimer = new Timer(Scheduler, null, TickScheduleInterval, TickScheduleInterval);
        }

        ~FtpJobScheduler()
        {
            DisposeCore();
        }

        public void AddJob(FtpJob job)
        {
            lock (syncJobs)
            {
                jobs.Enqueue(job);
            }
        }

        public void RemoveJob(FtpJob job)
        {
            lock (syncJobs)
            {
                // Rebuilds the queue without any reference equal to the job. A job already handed
                // to a thread is no longer queued and keeps running.
                if (!jobs.Contains(job))
                    return;

                var old = new Queue<FtpJob>(jobs);
                jobs.Clear();
                foreach (var j in old)
                {
                    if (j != job)
                        jobs.Enqueue(j);
                }
            }
        }

        public void Dispose()
        {
            DisposeCore();
            GC.SuppressFinalize(this);
        }

        private void Scheduler(object state)
        {
            // Timer callbacks can overlap when a tick runs long, and DisposeCore holds this lock
            // while tearing down threads. A tick that cannot take the lock is skipped instead of
            // blocking.
            if (!Monitor.TryEnter(syncScheduler))
                return;

            try
            {
                // Idle-thread cleanup runs only on ticks that found the queue empty, so threads
                // are not trimmed while work is waiting.
                if (!ScheduleQueueJobs())
                    StopDontUsedThread();
            }
            finally
            {
                Monitor.Exit(syncScheduler);
            }
        }

        private bool ScheduleQueueJobs()
        {
            lock (syncJobs)
            {
                var schedule = false;
                while (jobs.Count > 0)
                {
                    schedule = true;
                    // Each pass takes one job. With maxThreads 5, five busy threads and three
                    // queued jobs, the loop breaks and returns true, and the jobs wait for a later
                    // tick.
                    var t = threads.Find(t1 => !t1.IsHaveJob);
                    if (t == null)
                    {
                        if (threads.Count >= maxThreads)
                            break;

                        t = new FtpThread();
                        threads.Add(t);
                    }

                    t.ExecuteJob(jobs.Dequeue());
                }

                return schedule;
            }
        }

        private void StopDontUsedThread()
        {
            var now = DateTime.UtcNow;
            // A thread whose last job ended 30 seconds or more before this tick is removed. One
            // idle for 29 seconds survives until a later tick.
            foreach (var t in threads.FindAll(t1 => (!t1.IsHaveJob && ((now - t1.LastUseTime) >= MaxDownTime))))
            {
                threads.Remove(t);
                t.Dispose();
            }
        }

        private void DisposeCore()
        {
            if (disposed)
                return;

            disposed = true;

            // Останавливаем планировщик заданий
            schedulerTimer.Change(-1, -1);
            schedulerTimer.Dispose();

            // Останавливаем все запущенные задания и закрываем их потоки
            stopWorkEvents.Set();
            // Taking the scheduler lock waits out any running tick. Each FtpThread.Dispose joins
            // its thread, so this also waits for running jobs to return.
            lock (syncScheduler)
            {
                foreach (var thread in threads)
                    thread.Dispose();

                threads.Clear();
                jobs.Clear();
            }

            stopWorkEvents.Close();
        }

        private sealed class FtpThread : IDisposable
        {
            private bool disposed;
            private readonly ManualResetEvent stopThreadEvent = new ManualResetEvent(false);
            private readonly ManualResetEvent haveJobEvent = new ManualResetEvent(false);
            private readonly Thread thread;
            private FtpJob job;

            public FtpThread()
            {
                LastUseTime = DateTime.UtcNow;
                thread = new Thread(JobExecutorThread) { Name = "FtpThread.JobExecutorThread" };
                thread.Start();
            }

            ~FtpThread()
            {
                DisposeCore();
            }

            public DateTime LastUseTime { get; private set; }

            public bool IsHaveJob
            {
                // The event stays set from dispatch until the worker resets it after the job
                // returns. A zero-timeout check therefore reads busy or idle without blocking.
                get { return haveJobEvent.WaitOne(0, false); }
            }

            public void ExecuteJob(FtpJob jobForExecute)
            {
                job = jobForExecute;
                haveJobEvent.Set();
            }

            private void JobExecutorThread()
            {
                var handles = new[] { stopThreadEvent, haveJobEvent };
                while (true)
                {
                    var wait = WaitHandle.WaitAny(handles);
                    if (wait == 0 /* stopThreadEvent */)
                        break;

                    if (wait == 1 /* haveJobEvent */)
                    {
                        // Passing the stop event makes the job's IsCanceled turn true when this
                        // thread is disposed. LastUseTime is updated before the reset, so an idle
                        // thread shows when its last job ended.
                        job.ExecuteInternal(stopThreadEvent);
                        LastUseTime = DateTime.UtcNow;
                        haveJobEvent.Reset();
                    }
                }
            }

            public void Dispose()
            {
                DisposeCore();
                GC.SuppressFinalize(this);
            }

            private void DisposeCore()
            {
                if (disposed)
                    return;

                disposed = true;
                stopThreadEvent.Set();
                thread.Join();
                haveJobEvent.Close();
                stopThreadEvent.Close();
            }
        }
    }
}
