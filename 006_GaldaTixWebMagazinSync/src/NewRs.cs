/*
 * Immutable record of seven values, from КодРасчетногоСчета to Филиал. Each value is set once in
 * the constructor and exposed through a property with a private setter, so nothing outside the
 * class can change it after creation.
 */
namespace GaldaTix.WebMagazinSync
{
    internal sealed class NewRs
    {
        public NewRs(int кодРасчетногоСчета, string рс, int внутреннийКодПартнера, string наименованиеБанка,
            string бик, string кс, string филиал)
        {
            КодРасчетногоСчета = кодРасчетногоСчета;
            Рс = рс;
            ВнутреннийКодПартнера = внутреннийКодПартнера;
            НаименованиеБанка = наименованиеБанка;
            Бик = бик;
            Кс = кс;
            Филиал = филиал;
        }

        public int КодРасчетногоСчета { get; private set; }

        public string Рс { get; private set; }

        public int ВнутреннийКодПартнера { get; private set; }

        public string НаименованиеБанка { get; private set; }

        public string Бик { get; private set; }

        public string Кс { get; private set; }

        public string Филиал { get; private set; }
    }
}
