/*
 * Wraps fixed queries and stored-procedure calls against the market database on a caller-supplied
 * SqlConnection, and runs them all through the MsSqlExtension helpers. The formatted scalar
 * queries substitute a numeric code into a {0} placeholder, and each returns the first column of
 * the first row as a string. The two filter procedures share one pattern. The procedure's RETURN
 * code decides success, and on failure the message comes from a 300-character output parameter.
 */
using System.Collections.Generic;
using System.Data.SqlClient;

namespace GaldaTix.Utils.Db
{
    public static class MarketDbUtils
    {

        #region Запросы
        const string SELECT_SPID_CommandText = "SELECT cast(@@SPID as integer)";

        /// <summary>
        /// ExecuteScalarFmt fills {0} through String.Format, so user code 42 becomes "...WHERE [Код
        /// пользователя]=42".
        /// </summary>
        const string ИМЯ_ПОЛЬЗОВАТЕЛЯ_ПО_КОДУ_CommandText_P1 = @"SELECT [Имя пользователя] FROM [Пользователи] (NOLOCK) WHERE [Код пользователя]={0}";

        const string ИНТЕРВАЛ_ДАТ_В_ОТЧЕТЕ_CommandText_P1 = @"Select [Настраиваемые отчеты].[Интервал дат] From [Настраиваемые отчеты]  WITH (NOLOCK) Where [Код отчета]={0}";

        public const string СПИСОК_СТАТУСОВ_ДОКУМЕНТА_РАСХОД_CommandText = "EXEC RS_Список_статусов_документа @Код_типа_операции = 2";

        /// <summary>
        /// The result set must contain a column named Наименование, which
        /// GetRelativeDateIntervalNamesList reads.
        /// </summary>
        const string СПИСОК_ОТНОСИТЕЛЬНЫХ_ИНТЕРВАЛОВ_ДАТ_CommandText = "EXEC mm_SELECT 'Список относительных интервалов дат'";
        #endregion

        public const string СПИСОК_ПОЛЕЙ_ОТЧЕТОВ_ПО_СПРАВОЧНИКУ_ProcedureName = "mm_Список_полей_отчетов_по_справочнику";

        /// <summary>
        /// Получение списка наименований относительных интервалов дат.
        /// </summary>
        /// <param name="sqlCnn">Открытое соединение с MS SQL сервером.</param>
        /// <returns>Список наименований относительных интервалов дат.</returns>
        public static List<string> GetRelativeDateIntervalNamesList(SqlConnection sqlCnn)
        {
            var relativeDateIntervalNamesList = new List<string>();
            // ExecuteReader(string) does not open the connection, so sqlCnn must already be open;
            // disposing the reader releases it for the next command.
            using (var reader = sqlCnn.ExecuteReader(СПИСОК_ОТНОСИТЕЛЬНЫХ_ИНТЕРВАЛОВ_ДАТ_CommandText))
            {
                while (reader.Read())
                {
                    // Rows are added in the order the procedure returns them, and a DBNull name
                    // becomes an empty string through ToString.
                    relativeDateIntervalNamesList.Add(reader["Наименование"].ToString());
                }
            }

            return relativeDateIntervalNamesList;
        }

        /// <summary>
        /// Получение относительного интервала в отчете настраиваемых отчетов.
        /// </summary>
        /// <param name="sqlCnn">Открытое соединение с MS SQL сервером.</param>
        /// <param name="кодОтчета">Код отчета настраиваемых отчетов.</param>
        /// <returns>Наименование относительного интервала в отчете настраиваемых отчетов.</returns>
        public static string GetReportDateIntervalName(SqlConnection sqlCnn, long кодОтчета)
        {
            // If no report row matches, the scalar is null and ToString throws
            // NullReferenceException; a NULL column value yields an empty string instead.
            return sqlCnn.ExecuteScalarFmt(ИНТЕРВАЛ_ДАТ_В_ОТЧЕТЕ_CommandText_P1, кодОтчета).ToString();
        }

        public static string GetUserNameById(this SqlConnection sqlCnn, int marketUserId)
        {
            // The connection must already be open, because ExecuteScalarFmt does not open it.
            return sqlCnn.ExecuteScalarFmt(ИМЯ_ПОЛЬЗОВАТЕЛЯ_ПО_КОДУ_CommandText_P1, marketUserId).ToString();
        }

        public static int GetSpid(this SqlConnection sqlCnn)
        {
            return (int)sqlCnn.ExecuteScalar(SELECT_SPID_CommandText);
        }

        public static void UpdateExportSchemeTemplateFilePath(SqlConnection sqlCnn, int exportSchemaId, string templateFilePath)
        {
            // This overload opens a closed connection and closes it afterwards; a null path is
            // stored as an empty string rather than NULL.
            sqlCnn.ExecuteNonQuery("UPDATE [Схемы экспорта] SET [Наименование файла]=@templateFilePath WHERE [Код схемы экспорта]=@exportSchemaId",
                new[]
                {
                    new SqlParameter("@templateFilePath", templateFilePath ?? string.Empty),
                    new SqlParameter("@exportSchemaId", exportSchemaId)
                });
        }

        /// <summary>
        /// Настраиваемый отчет: восстановление значений фильтра.
        /// </summary>
        public static bool Настраиваемый_отчет_восстановление_фильтра(SqlConnection sqlCnn, int spid, int reportId,
            out string message)
        {
            var messageParam = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");

            // ExecuteNonQuerySp appends a return-value parameter and returns the procedure's
            // RETURN code.
            var code = sqlCnn.ExecuteNonQuerySp("Настраиваемый_отчет_восстановление_фильтра",
                new SqlParameter("@spid", spid),
                new SqlParameter("@Код_отчета", reportId),
                messageParam);

            // A negative code means failure and the output parameter carries the reason; zero or
            // positive means success with a null message.
            if (code < 0)
            {
                message = messageParam.Value.ToString();
                return false;
            }

            message = null;

            return true;
        }

        /// <summary>
        /// Настраиваемый отчет: запись фильтра.
        /// </summary>
        public static bool Настраиваемый_отчет_запись_фильтра(SqlConnection sqlCnn, int spid, int reportId,
            out string message)
        {
            var messageParam = DbUtils.NewOutputStringSqlParameter(300, "@Сообщение");

            var code = sqlCnn.ExecuteNonQuerySp("Настраиваемый_отчет_запись_фильтра",
                new SqlParameter("@spid", spid),
                new SqlParameter("@Код_отчета", reportId),
                new SqlParameter("@Только_аналитика", ""),
                messageParam);

            if (code < 0)
            {
                message = messageParam.Value.ToString();
                return false;
            }

            message = null;

            return true;
        }
    }
}
