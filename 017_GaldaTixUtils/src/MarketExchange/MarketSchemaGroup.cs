namespace GaldaTix.Utils.MarketExchange
{
    /// <summary>
    /// Группа схем импорта (колонка "Код_группы_схем_импорта").
    /// </summary>
    public enum MarketSchemaGroup
    {
        /// <summary>
        /// Группа не задана или не известна.
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// Обмен с ABCP (WebApi).
        /// </summary>
        ABCP = 1
    }
}
