namespace GaldaTix.Utils.Threading
{
  /// <summary>
  /// Состояния задания (те же биты, что хранит <see cref="Job"/>).
  /// </summary>
  public enum JobState
  {
    Executing = 1,
    InQueue = 2,
    Frozen = 4,
    IsForced = 8
  }
}
