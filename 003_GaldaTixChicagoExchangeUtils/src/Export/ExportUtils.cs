/*
 * Turns one field of a SQL result into the text that ExportTable writes between tags, choosing the
 * format from the server's type name. Bits become 1 or 0, whole numbers use their default
 * ToString, decimals and floats go through Formater, dates are written as year-month-day, and text
 * is escaped for XML unless its column is named counteragents, units or attributes. A null field
 * returns null, which the printer turns into an empty element.
 */
using System;
using System.Text;
using GaldaTix.Utils;

namespace GaldaTix.ChicagoExchangeUtils.Export
{
    public static class ExportUtils
    {
        public const string DateFormat = "yyyy-MM-dd";

        /// <summary>
        /// The ampersand is replaced first, so the entities added after it are not escaped again:
        /// "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". Quotes are left as they are, which is
        /// enough for element text.
        /// </summary>
        public static string FormatForXML(string s)
        {
            return s
                .Replace(@"&", @"&amp;")
                .Replace(@"<", @"&lt;")
                .Replace(@">", @"&gt;");
        }

        /// <summary>
        /// Any type name not listed below is read with GetString, so a non-text column such as
        /// bigint throws and is reported through the catch block.
        /// </summary>
        public static string ExtractString(System.Data.SqlClient.SqlDataReader reader, int index)
        {
            try
            {
                if (reader.IsDBNull(index)) return null;
                switch (reader.GetDataTypeName(index))
                {
                    case @"bool":
                    case @"bit":
                        return reader.GetBoolean(index) ? @"1" : @"0";
                    case @"byte":
                    case @"tinyint":
                        byte b = reader.GetByte(index);
                        return b.ToString();
                    case @"int":
                    case @"Int32":
                        int i = reader.GetInt32(index);
                        return i.ToString();
                    case @"decimal":
                    case @"numeric":
                    case @"money":
                        return Formater.ToString(reader.GetDecimal(index), true);
                    case @"float":
                        return Formater.ToString(reader.GetDouble(index), true);
                    case @"date":
                    case @"datetime":
                        DateTime t = reader.GetDateTime(index);
                        // Only the date is kept; any time of day in a datetime value is dropped.
                        return t.ToString(ExportUtils.DateFormat);
                    default:
                        // Text columns with these three names are written without escaping, so any
                        // markup they hold goes into the output as real nested elements.
                        switch (reader.GetName(index))
                        {
                            case "counteragents":
                            case "units":
                            case "attributes":
                                return reader.GetString(index);
                            default:
                                return ExportUtils.FormatForXML(reader.GetString(index));
                        }
                }
            }
            catch (Exception ex)
            {
                // The original exception is kept as the inner exception, and the column name and
                // server type name are added to the message.
                throw new Exception(string.Format("Исключение в поле {0} [{1}]", reader.GetName(index),
                    reader.GetDataTypeName(index)), ex);
            }
        }
    }
}
