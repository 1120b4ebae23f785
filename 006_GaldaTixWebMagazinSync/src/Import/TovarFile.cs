namespace GaldaTix.WebMagazinSync.Import
{
    
    /// <summary>
    /// Информация упрощенного фтп-файла.
    /// </summary>
    public class TovarFile
    {
        /// <param name="реальноеИмя">Полный путь физического файла.</param>
        /// <param name="guidВТаблице">Строка из таблицы БД.</param>
        /// <param name="имяНаФтп">Имя файла при экспорте на сервер.</param>
        /// <param name="примечание">Комментарий к выгруженному файлу.</param>
        public TovarFile(string реальноеИмя, string guidВТаблице, string имяНаФтп, string примечание)
        {
            РеальноеИмя = реальноеИмя;
            GuidВТаблице = guidВТаблице;
            ИмяНаФтп = имяНаФтп;
            Примечание = примечание;
        }

        /// <summary>
        /// Полный путь физического файла.
        /// </summary>
        public string РеальноеИмя { get; private set; }
        /// <summary>
        /// Строка из таблицы БД.
        /// </summary>
        public string GuidВТаблице  { get; private set; }
        /// <summary>
        /// Имя файла при экспорте на сервер.
        /// </summary>
        public string ИмяНаФтп  { get; private set; }
        /// <summary>
        /// Комментарий к выгруженному файлу.
        /// </summary>
        public string Примечание  { get; private set; }
    }
}
