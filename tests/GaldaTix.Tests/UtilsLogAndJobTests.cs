/*
 * Checks how the log file orders context output, and checks the job scheduler's scheduled and
 * forced runs. Lines written to the log appear in order of writing, while a context's lines follow
 * only when the context is closed. The scheduler runs a job whose next time has passed at its
 * minute tick and runs another on demand, with a counting job recording both.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using GaldaTix.Utils;
using GaldaTix.Utils.Logging;
using GaldaTix.Utils.Threading;
using Xunit;

namespace GaldaTix.Tests
{
    public class UtilsLogAndJobTests
    {
        [Fact]
        public void ContextIsWrittenIntoLogFileWhenClosed()
        {
            var fileName = Path.Combine(Path.GetTempPath(), "galdatix-log-" + Guid.NewGuid() + ".log");
            try
            {
                using (ILog log = new LogFile(fileName, false))
                {
                    log.WriteLine("первая");
                    // The context's line is held until the context is disposed, so it lands after
                    // вторая even though it was written first.
                    using (var context = log.BeginContext())
                    {
                        context.WriteLine("в контексте {0}", 1);
                        log.WriteLine("вторая");
                    }
                    // A context that is never disposed is still written when the log closes, as
                    // the file's last line.
                    log.BeginContext().WriteLine("открытый контекст");
                    // Writes the message line, followed by a line starting with the exception.
                    log.WriteException(new InvalidOperationException("сбой"), "третья");
                }

                var lines = File.ReadAllLines(fileName);
                // Each line starts with a dd.dd.dd hh:mm:ss.fff stamp, which is removed before
                // comparing.
                var stamp = new Regex(@"^\d\d\.\d\d\.\d\d \d\d:\d\d:\d\d\.\d{3} ");
                Assert.Equal(new[] { "первая", "вторая", "в контексте 1", "третья" },
                    new[] { lines[0], lines[1], lines[2], lines[3] }.Select(l => stamp.Replace(l, "")));
                Assert.Matches(stamp, lines[0]);
                Assert.StartsWith("Исключение: System.InvalidOperationException: сбой", lines[4]);
                Assert.EndsWith("открытый контекст", lines[lines.Length - 1]);
            }
            finally
            {
                File.Delete(fileName);
            }
        }

        [Fact]
        public void SchedulerRunsScheduledJobAndForcedJob()
        {
            using (var scheduler = new JobScheduler())
            {
                var scheduled = new CountingJob(true);
                var forced = new CountingJob(false);
                scheduler.Add(scheduled);
                scheduler.Add(forced);

                // планировщик срабатывает на границе минуты
                Assert.Equal(JobForceResult.Successful, scheduler.ForceExecute(forced, "параметр", TimeSpan.FromSeconds(90)));
                Assert.Equal(1, forced.Count);
                Assert.Equal("параметр", forced.ForceParams);

                // The scheduled job's first time has already passed, so it runs at the next tick;
                // after that its time is a day ahead and the count stays 1.
                Assert.True(scheduled.Executed.Wait(TimeSpan.FromSeconds(90)));
                Assert.Equal(1, scheduled.Count);
                // A job never added to the scheduler is refused.
                Assert.Throws<ArgumentException>(() => scheduler.ForceExecute(new CountingJob(false), null));
            }
        }

        /// <summary>
        /// Counts runs and signals the first one; a forced-only job gets its first time a day
        /// ahead, so only forcing runs it.
        /// </summary>
        private sealed class CountingJob : Job
        {
            private readonly bool runAtFirstTick;
            private DateTime next;

            public CountingJob(bool runAtFirstTick)
            {
                this.runAtFirstTick = runAtFirstTick;
            }

            public readonly ManualResetEventSlim Executed = new ManualResetEventSlim();

            public int Count;

            public object ForceParams;

            public override DateTime NextExecuteTime
            {
                get { return next; }
            }

            protected override void Execute()
            {
                // Execute runs on the scheduler's thread while the test reads Count, hence the
                // Interlocked increment.
                Interlocked.Increment(ref Count);
                Executed.Set();
            }

            protected override void SetForceParams(object @params)
            {
                ForceParams = @params;
            }

            /// <summary>
            /// Zeroing the seconds sets the time to the start of the current minute, already past:
            /// 12:34:56.789 becomes 12:34:00.789, with the milliseconds kept.
            /// </summary>
            protected override void InitNextExecuteTime(DateTime utcNow)
            {
                // первый запуск на ближайшей границе минуты либо через сутки
                next = runAtFirstTick ? utcNow.AddSeconds(-utcNow.Second) : utcNow.AddDays(1);
            }

            /// <summary>
            /// After each run the next time moves a day ahead, so no second run happens during the
            /// test.
            /// </summary>
            protected override void UpdateNextExecuteTime(DateTime utcNow)
            {
                next = utcNow.AddDays(1);
            }
        }
    }
}
