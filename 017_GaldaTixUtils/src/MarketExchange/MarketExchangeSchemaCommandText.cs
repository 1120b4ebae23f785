/*
 * Builds SQL command strings for the [Схемы Обмена] table: an existence check, selects, a delete
 * and name lookups. Integer ids are formatted straight into the text, while names go through
 * QuoteText. ExecuteAndGetIdentity appends SCOPE_IDENTITY() so a caller can run an insert and read
 * the new key in one batch.
 */
using System;

namespace GaldaTix.Utils.MarketExchange
{
    internal static class MarketExchangeSchemaCommandText
    {
        internal static string TableExists()
        {
            return "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME IN ('Схемы Обмена')";
        }

        internal static string ExecuteAndGetIdentity(string otherCommand)
        {
            return String.Format("{0}; SELECT SCOPE_IDENTITY();", otherCommand);
        }

        internal static string SelectAll()
        {
            return "SELECT * FROM [Схемы Обмена]";
        }

        internal static string SelectAllActive()
        {
            return "SELECT * FROM [Схемы Обмена] WHERE Активная = 1";
        }

        internal static string SelectById(int id)
        {
            return String.Format("SELECT * FROM [Схемы Обмена] WHERE [Код схемы]={0}", id);
        }

        internal static string Delete(int id)
        {
            return String.Format("DELETE FROM [Схемы Обмена] WHERE [Код схемы]={0}", id);
        }

		internal static string FindByName(string name)
		{
			return String.Format("SELECT [Схемы Обмена].[Наименование схемы] FROM [Схемы Обмена] WHERE [Наименование схемы]={0}", QuoteText(name));
		}

		internal static string ExistsOther(string name, int currentId)
		{
			return String.Format("SELECT [Схемы Обмена].[Наименование схемы] FROM [Схемы Обмена] WHERE ([Наименование схемы]={0}) AND ([Код схемы] <> {1})", QuoteText(name), currentId);
		}

		private static string QuoteText(string value)
		{
			// A null name becomes an empty string. Each single quote is doubled and the result is
			// wrapped as a Unicode literal, so O'Neil gives N'O''Neil'.
			return "N'" + (value ?? String.Empty).Replace("'", "''") + "'";
		}
    }
}
