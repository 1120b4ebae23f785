/*
 * Exception thrown when a backup plan file cannot be read or holds invalid data.
 */
namespace GaldaTix.Utils
{
  using System;
  using System.Runtime.Serialization;

  [Serializable]
  public class BackupPlanException : Exception
  {
    public BackupPlanException()
    {
    }

    public BackupPlanException(string message) : base(message)
    {
    }

    public BackupPlanException(string message, Exception inner) : base(message, inner)
    {
    }

    /// <summary>
    /// Serialization constructor, needed so that the [Serializable] exception can be rebuilt after
    /// serialization.
    /// </summary>
    protected BackupPlanException(SerializationInfo info, StreamingContext context) : base(info, context)
    {
    }
  }
}
