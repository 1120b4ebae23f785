using System;
using System.Threading;

namespace GaldaTix.Utils.Threading
{
  /// <summary>
  /// Вспомогательные методы планировщика заданий.
  /// </summary>
  internal static class Utils
  {
    /// <summary>
    /// Интервал опроса условия в <see cref="WaitLoop"/>.
    /// </summary>
    private static readonly TimeSpan WaitStep = TimeSpan.FromMilliseconds(50);

    /// <summary>
    /// Отбрасывает секунды и доли секунды (задания сравнивают время с точностью до минут).
    /// </summary>
    public static DateTime TruncSeconds(DateTime time)
    {
      return new DateTime(time.Ticks - time.Ticks % TimeSpan.TicksPerMinute, time.Kind);
    }

    /// <summary>
    /// Ждет, пока условие истинно, но не дольше <paramref name="timeout"/> (-1 мс - без ограничения).
    /// </summary>
    public static void WaitLoop(Func<bool> condition, TimeSpan timeout)
    {
      var infinite = timeout == Timeout.InfiniteTimeSpan;
      var deadline = DateTime.UtcNow + (infinite ? TimeSpan.Zero : timeout);
      while (condition())
      {
        if (!infinite && DateTime.UtcNow >= deadline)
          return;
        Thread.Sleep(WaitStep);
      }
    }
  }
}
