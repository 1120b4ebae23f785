/*
 * Immutable record of one document row, built by ImportWorker.LoadDocuments from a MySQL reader
 * and copied field by field into MS SQL by InsertDoc. Every value is set once through the
 * constructor and exposed through properties with private setters.
 */
using System;

namespace GaldaTix.PdaExchange.Import
{
    internal sealed class Document
    {
        /// <summary>
        /// The last parameter, guide, is stored in the Guid property; LoadDocuments passes
        /// DateTime.MinValue for both ДатаСоздания and ДатаПоследнегоРедактирования.
        /// </summary>
        public Document(int кодЗаписиДокумента, string номерДокумента, DateTime дата,
                        string примечаниеКЗаказу, int кодДоговора, int кодДокумента, int кодТипаОперации,
                        decimal суммаОплаты, int кодРасходногоДокумента, DateTime датаСоздания,
                        DateTime датаПоследнегоРедактирования, int кодАгента, string guide)
        {
            КодЗаписиДокумента = кодЗаписиДокумента;
            НомерДокумента = номерДокумента;
            Дата = дата;
            ПримечаниеКЗаказу = примечаниеКЗаказу;
            КодДоговора = кодДоговора;
            КодДокумента = кодДокумента;
            КодТипаОперации = кодТипаОперации;
            СуммаОплаты = суммаОплаты;
            КодРасходногоДокумента = кодРасходногоДокумента;
            ДатаСоздания = датаСоздания;
            ДатаПоследнегоРедактирования = датаПоследнегоРедактирования;
            КодАгента = кодАгента;
            Guid = guide;
        }
        /// <summary>
        /// КодЗаписиДокумента keys the goods query and the MySQL state updates; КодАгента is only
        /// written to the log by LoadTovarsForDoc.
        /// </summary>
        public int КодЗаписиДокумента { get; private set; }
        public string НомерДокумента { get; private set; }
        public DateTime Дата { get; private set; }
        public string ПримечаниеКЗаказу { get; private set; }
        public int КодДоговора { get; private set; }
        public int КодДокумента { get; private set; }
        public int КодТипаОперации { get; private set; }
        public decimal СуммаОплаты { get; private set; }
        public int КодРасходногоДокумента { get; private set; }
        public DateTime ДатаСоздания { get; private set; }
        public DateTime ДатаПоследнегоРедактирования { get; private set; }
        public int КодАгента { get; private set; }
        public string Guid { get; private set; }
    }
}
