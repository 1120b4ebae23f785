namespace GaldaTix.Utils
{
  using System;
  using System.Threading;

  public static class MethodInvoker
  {
    /// <summary>
    /// Выполняет указанный <paramref name="callback"/> в отдельном потоке с ожиданием завершения
    /// его выполнения не более чем в течении указанного времени <paramref name="millisecondsTimeout"/>.
    /// </summary>
    /// <param name="millisecondsTimeout">Максимальное время ожидания завершения выполнения метода <paramref name="callback"/>.</param>
    /// <param name="callback">Метод для выполения.</param>
    /// <param name="state">Параметр, передаваемый в метод <paramref name="callback"/>.</param>
    /// <returns>
    /// Экземпляр класса <see cref="IMethodInvokerResult"/>, содержащий результаты выполнения метода <paramref name="callback"/>.
    /// </returns>
    public static IMethodInvokerResult Invoke(int millisecondsTimeout, MethodInvokerCallback callback, object state)
    {
      return Invoke(TimeSpan.FromMilliseconds(millisecondsTimeout), callback, state);
    }

    /// <summary>
    /// Выполняет указанный <paramref name="callback"/> в отдельном потоке с ожиданием завершения
    /// его выполнения не более чем в течении указанного времени <paramref name="timeout"/>.
    /// </summary>
    /// <param name="timeout">Максимальное время ожидания завершения выполнения метода <paramref name="callback"/>.</param>
    /// <param name="callback">Метод для выполения.</param>
    /// <param name="state">Параметр, передаваемый в метод <paramref name="callback"/>.</param>
    /// <returns>
    /// Экземпляр класса <see cref="IMethodInvokerResult"/>, содержащий результаты выполнения метода <paramref name="callback"/>.
    /// </returns>
    public static IMethodInvokerResult Invoke(TimeSpan timeout, MethodInvokerCallback callback, object state)
    {
      var result = new MethodInvokerResult(callback, state);
      var thread = new Thread(objInvokeResult =>
      {
        var invokeResult = (MethodInvokerResult)objInvokeResult;
        var isNormalCompletion = true;
        try
        {
          invokeResult.Callback(invokeResult.State);
        }
        catch (ThreadAbortException)
        {
          isNormalCompletion = false;
          Thread.ResetAbort();
        }
        catch (Exception ex)
        {
          invokeResult.Error = ex;
        }
        finally
        {
          if (isNormalCompletion)
          {
            try
            {
              invokeResult.EndInvokeCallback.Set();
            }
            catch
            {
            }
          }
        }
      });

      thread.Name = "MethodInvokerThread";
      thread.Start(result);
      result.IsSuccess = result.EndInvokeCallback.WaitOne(timeout, false);
      if (!result.IsSuccess)
      {
        thread.Abort();
        result.IsTimeout = true;
      }
      else
      {
        result.IsSuccess = result.Error == null;
      }

      result.EndInvokeCallback.Close();

      return result;
    }

    private sealed class MethodInvokerResult : IMethodInvokerResult
    {
      private readonly MethodInvokerCallback callback;
      private readonly object state;
      private readonly ManualResetEvent endInvokeCallback = new ManualResetEvent(false);

      public MethodInvokerResult(MethodInvokerCallback callback, object state)
      {
        this.callback = callback;
        this.state = state;
      }

      public ManualResetEvent EndInvokeCallback
      {
        get { return this.endInvokeCallback; }
      }

      public MethodInvokerCallback Callback
      {
        get { return this.callback; }
      }

      public object State
      {
        get { return this.state; }
      }

      public bool IsSuccess { get; internal set; }

      public bool IsTimeout { get; internal set; }

      public Exception Error { get; internal set; }
    }
  }
}
