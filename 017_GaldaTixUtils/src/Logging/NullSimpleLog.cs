namespace GaldaTix.Utils.Logging
{
    /// <summary>
    /// Пустой простой лог
    /// </summary>
    public class NullSimpleLog : ISimpleLog
    {
        #region Constants and Fields

        /// <summary>
        /// Экземпляр класса
        /// </summary>
        public static readonly NullSimpleLog Null = new NullSimpleLog();

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Закрытый конструктор
        /// </summary>
        private NullSimpleLog()
        {
        }

        #endregion

        #region Implemented Interfaces

        #region ISimpleLog

        /// <summary>
        /// Запись в лог
        /// </summary>
        /// <param name="value">данные</param>
        /// <returns>Лог</returns>
        public ISimpleLog Write(string value)
        {
            return this;
        }

        /// <summary>
        /// Запись в лог по формату
        /// </summary>
        /// <param name="format">формат</param>
        /// <param name="args">аргументы</param>
        /// <returns>Лог</returns>
        public ISimpleLog Write(string format, params object[] args)
        {
            return this;
        }

        /// <summary>
        /// Запись в лог строки
        /// </summary>
        /// <param name="value">данные</param>
        /// <returns>Лог</returns>
        public ISimpleLog WriteLine(string value)
        {
            return this;
        }

        /// <summary>
        /// Запись в лог строки по формату
        /// </summary>
        /// <param name="format">формат</param>
        /// <param name="args">аргументы</param>
        /// <returns>Лог</returns>
        public ISimpleLog WriteLine(string format, params object[] args)
        {
            return this;
        }

        /// <summary>
        /// Запись в лог пустой строки
        /// </summary>
        /// <returns>Лог</returns>
        public ISimpleLog WriteLine()
        {
            return this;
        }

        #endregion

        #endregion
    }
}
