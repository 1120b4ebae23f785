namespace GaldaTix.Utils.Logging
{
    /// <summary>
    /// Простой лог: каждый метод возвращает сам лог, чтобы записи можно было соединять в цепочку.
    /// </summary>
    public interface ISimpleLog
    {
        ISimpleLog Write(string value);

        ISimpleLog Write(string format, params object[] args);

        ISimpleLog WriteLine(string value);

        ISimpleLog WriteLine(string format, params object[] args);

        ISimpleLog WriteLine();
    }
}
