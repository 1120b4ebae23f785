namespace GaldaTix.WebMagazinSync.Import
{
    /// <summary>
    /// Статусы подтверждения сайта.
    /// </summary>
    internal class WebDocStatus
    {
        /// <summary>
        /// Создание статуса подтверждения.
        /// </summary>
        /// <param name="id">Код статуса подтверждения.</param>
        /// <param name="name">Название статуса подтверждения.</param>
        /// <param name="idMarket">Код статуса Маркета, сопоставленный коду статуса подтверждения.</param>
        public WebDocStatus(int id, string name, int idMarket)
        {
            Id = id;
            Name = name;
            IdStatusMarket = idMarket;
        }

        /// <summary>
        /// Код статуса подтверждения.
        /// </summary>
        public int Id { get; private set; }

        /// <summary>
        /// Название статуса подтверждения.
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// Код статуса Маркета, сопоставленный коду статуса подтверждения.
        /// </summary>
        public int IdStatusMarket { get; private set; }
    }
}
