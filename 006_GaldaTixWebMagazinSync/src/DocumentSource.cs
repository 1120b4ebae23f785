namespace GaldaTix.WebMagazinSync
{
    /// <summary>
    /// Источник документов для экспорта
    /// </summary>
    public enum DocumentSource
    {
        /// <summary>
        /// Документы по активным клиентам
        /// </summary>
        ActiveClient = 0,
        /// <summary>
        /// Документы по новым клиентам
        /// </summary>
        NewClients = 1,
    }
}
