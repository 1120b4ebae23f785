namespace GaldaTix.WebMagazinSync
{
    /// <summary>
    /// Тип задания
    /// </summary>
    enum WmJobType
    {
        /// <summary>
        /// Импорт
        /// </summary>
        Import = 0,

        /// <summary>
        /// Экспорт
        /// </summary>
        Export = 1,
    }
}
