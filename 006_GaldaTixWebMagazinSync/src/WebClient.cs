/*
 * Immutable record of a client's data, assigned once in a constructor and exposed through
 * properties with private setters. The shorter constructor forwards everything to the longer one
 * and supplies 0 for кодПартнера, so КодПартнера is 0 whenever that argument is omitted.
 */
namespace GaldaTix.WebMagazinSync
{
    internal sealed class WebClient
    {
        /// <summary>
        /// This shorter form serves callers without a partner code and delegates, so all
        /// assignments live in one constructor.
        /// </summary>
        public WebClient(int внутреннийКод, string наименованиеПартнера, string пунктРазгрузки, string логин,
            string пароль, string адрес, string доверенноеЛицо, string окпо, string контактныеТелефоны,
            string инн, string электроннаяПочта, byte[] bp, string город)
            : this(внутреннийКод, наименованиеПартнера, пунктРазгрузки, логин, пароль, адрес, доверенноеЛицо,
                окпо, контактныеТелефоны, инн, электроннаяПочта, 0, bp, город)
        {
        }

        public WebClient(int внутреннийКод, string наименованиеПартнера, string пунктРазгрузки, string логин,
            string пароль, string адрес, string доверенноеЛицо, string окпо, string контактныеТелефоны,
            string инн, string электроннаяПочта, int кодПартнера, byte[] bp, string город)
        {
            ВнутреннийКод = внутреннийКод;
            НаименованиеПартнера = наименованиеПартнера;
            ПунктРазгрузки = пунктРазгрузки;
            Логин = логин;
            Адрес = адрес;
            ДоверенноеЛицо = доверенноеЛицо;
            Окпо = окпо;
            КонтактныеТелефоны = контактныеТелефоны;
            Инн = инн;
            ЭлектроннаяПочта = электроннаяПочта;
            КодПартнера = кодПартнера;
            // Пароль is computed from the bp byte array by Utils.DecodeBuffer, so its value
            // depends on that helper's decoding.
            Пароль = Utils.DecodeBuffer(bp);
            Город = город;
        }

        public int ВнутреннийКод { get; private set; }

        public string НаименованиеПартнера { get; private set; }

        public string ПунктРазгрузки { get; private set; }

        public string Логин { get; private set; }

        public string Пароль { get; private set; }

        public string Адрес { get; private set; }

        public string ДоверенноеЛицо { get; private set; }

        public string Окпо { get; private set; }

        public string КонтактныеТелефоны { get; private set; }

        public string Инн { get; private set; }

        public int КодПартнера { get; private set; }

        public string ЭлектроннаяПочта { get; private set; }

        public string Город { get; private set; }
    }
}
