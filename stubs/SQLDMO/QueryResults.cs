// Заменяет объект SQL-DMO QueryResults (COM, sqldmo.dll): результат запроса, строки и колонки с 1.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace SQLDMO
{
    /// <summary>
    /// Результат запроса (интерфейс SQL-DMO QueryResults).
    /// </summary>
    public interface QueryResults
    {
        int Rows { get; }

        int Columns { get; }

        string ColumnName(int Column);

        string GetColumnString(int Row, int Column);

        int GetColumnLong(int Row, int Column);
    }

    /// <summary>
    /// Реализация <see cref="QueryResults"/> над прочитанной таблицей.
    /// </summary>
    public class QueryResultsClass : QueryResults
    {
        /// <summary>
        /// This stub holds a single result set, unlike SQL-DMO QueryResults, which can hold several
        /// and switches between them through CurrentResultSet.
        /// </summary>
        private readonly DataTable table;

        internal QueryResultsClass(DataTable table)
        {
            this.table = table;
        }

        internal DataTable Table
        {
            get { return table; }
        }

        public int Rows
        {
            get { return table.Rows.Count; }
        }

        public int Columns
        {
            get { return table.Columns.Count; }
        }

        public string ColumnName(int Column)
        {
            return table.Columns[Column - 1].ColumnName;
        }

        public string GetColumnString(int Row, int Column)
        {
            return Convert.ToString(table.Rows[Row - 1][Column - 1]);
        }

        public int GetColumnLong(int Row, int Column)
        {
            var value = table.Rows[Row - 1][Column - 1];
            return value is DBNull ? 0 : unchecked((int)Convert.ToInt64(value));
        }
    }

    /// <summary>
    /// Мультистроки SQL-DMO: список значений в квадратных скобках через запятую ("]" внутри - "]]").
    /// </summary>
    internal static class Multistring
    {
        public static List<string> Parse(string multistring)
        {
            var result = new List<string>();
            var text = (multistring ?? string.Empty).Trim();
            if (!text.StartsWith("["))
            {
                if (text.Length > 0)
                    result.Add(text);
                return result;
            }
            var i = 0;
            while (i < text.Length)
            {
                if (text[i] != '[')
                {
                    i++;
                    continue;
                }
                var value = new StringBuilder();
                for (i++; i < text.Length; i++)
                {
                    if (text[i] == ']')
                    {
                        if (i + 1 < text.Length && text[i + 1] == ']')
                            i++;
                        else
                            break;
                    }
                    value.Append(text[i]);
                }
                result.Add(value.ToString());
                i++;
            }
            return result;
        }

        /// <summary>
        /// "DISK = @file0, DISK = @file1" для файлов мультистроки; значения - в параметры.
        /// </summary>
        public static string DiskList(string files, List<SqlParameter> parameters)
        {
            var disks = new List<string>();
            foreach (var file in Parse(files))
            {
                var name = "@file" + disks.Count;
                disks.Add("DISK = " + name);
                parameters.Add(new SqlParameter(name, file));
            }
            return string.Join(", ", disks);
        }
    }
}
