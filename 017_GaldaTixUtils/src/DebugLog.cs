/*
 * Writes text lines to an ILog, each prefixed with a fixed name. Every Print and PrintException
 * overload builds one string and passes it to PrintCore, which writes it under a lock.
 */
namespace GaldaTix.Utils
{
  using System;
  using System.Diagnostics;

  using GaldaTix.Utils.Logging;

  public sealed class DebugLog 
  {
    private readonly string namePrefix;
    private readonly ILog log;
    private readonly object syncLog = new object();

    public DebugLog(string namePrefix, ILog log)
    {
      if (string.IsNullOrEmpty(namePrefix))
      {
        // Both null and empty prefixes throw ArgumentNullException.
        throw new ArgumentNullException("namePrefix");
      }

      this.namePrefix = namePrefix;
      this.log = log;
    }

    private void PrintCore(string text)
    {
      // The lock is per instance, so writes through the same DebugLog never overlap, and each line
      // is written as "prefix: text".
      lock (this.syncLog)
      {
        this.log.WriteLine("{0}: {1}", this.namePrefix, text);
      }
    }

    [Conditional("DEBUG")]
    private static void OutputToDebugLog(string format, params object[] args)
    {
    }

    public void Print(string message)
    {
      PrintCore(message);
    }

    public void Print(string format, params object[] args)
    {
      // The string is formatted before the lock is taken, so only the write itself is serialised.
      PrintCore(string.Format(format, args));
    }

    public void Print(object value)
    {
      PrintCore(value.ToString());
    }

    public void PrintException(Exception exception)
    {
      this.Print("Исключение: {0}", exception);
    }

    public void PrintException(Exception exception, string format, params object[] args)
    {
      var str = new System.Text.StringBuilder();
      // The caller's message goes first and the exception text goes on the next line.
      str.AppendFormat(format, args).AppendLine();
      str.AppendFormat("Исключение: {0}", exception);
      this.Print(str.ToString());
    }

    public void PrintException(Exception exception, string message)
    {
      var str = new System.Text.StringBuilder();
      str.AppendLine(message);
      str.AppendFormat("Исключение: {0}", exception);
      this.Print(str.ToString());
    }
  }
}
