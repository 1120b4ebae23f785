/*
 * Immutable goods row belonging to one document, filled from a MySQL reader in
 * ImportWorker.LoadTovarsForDoc and written to MS SQL one row at a time by InsertTovars.
 */
using System.Data.SqlClient;
using MySql.Data.MySqlClient;
using GaldaTix.Utils;
using MySqlHelpers = GaldaTix.Utils.Db.MySqlExtension;
using GaldaTix.PdaExchange.Properties;

namespace GaldaTix.PdaExchange.Import
{
    internal sealed class Tovar
    {
        /// <summary>
        /// InsertTovars passes on only КодТовара, КодПартииТовара, Количество, ЦенаШт and Фейсы,
        /// formatting the decimals through Formater.ToString.
        /// </summary>
        public Tovar(int кодЗаписи, int кодЗаписиДокумента,
            int кодТовара, int кодПартииТовара, decimal количество, decimal ценаШт, decimal фейсы)
        {
            КодЗаписи = кодЗаписи;
            КодЗаписиДокумента = кодЗаписиДокумента;
            КодТовара = кодТовара;
            КодПартииТовара = кодПартииТовара;
            Количество = количество;
            ЦенаШт = ценаШт;
            Фейсы = фейсы;
        }
        public int КодЗаписи { get; private set; }
        public int КодЗаписиДокумента { get; private set; }
        public int КодТовара { get; private set; }
        public int КодПартииТовара { get; private set; }
        public decimal Количество { get; private set; }
        public decimal ЦенаШт { get; private set; }
        public decimal Фейсы { get; private set; }
    }
}
