namespace GaldaTix.Utils
{
  using System;

  /// <summary>
  /// Метод, выполняемый <see cref="MethodInvoker"/>.
  /// </summary>
  public delegate void MethodInvokerCallback(object state);

  /// <summary>
  /// Результат выполнения метода через <see cref="MethodInvoker"/>.
  /// </summary>
  public interface IMethodInvokerResult
  {
    /// <summary>
    /// Метод завершился вовремя и без исключения.
    /// </summary>
    bool IsSuccess { get; }

    /// <summary>
    /// Метод не завершился за отведенное время.
    /// </summary>
    bool IsTimeout { get; }

    /// <summary>
    /// Исключение, выброшенное методом.
    /// </summary>
    Exception Error { get; }
  }
}
