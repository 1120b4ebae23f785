namespace GaldaTix.Utils.Threading
{
  /// <summary>
  /// Результат принудительного выполнения задания.
  /// </summary>
  public enum JobForceResult
  {
    /// <summary>
    /// Задание выполнено.
    /// </summary>
    Successful,

    /// <summary>
    /// Принудительное выполнение уже запрошено другим вызовом.
    /// </summary>
    AllreadyForce,

    /// <summary>
    /// Задание не выполнилось за отведенное время.
    /// </summary>
    TimeoutExecute,

    /// <summary>
    /// Ошибка при выполнении.
    /// </summary>
    Error
  }
}
