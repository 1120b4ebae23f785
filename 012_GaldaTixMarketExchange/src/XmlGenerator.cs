/*
 * Builds an XML document from a template stored as rows of the table XML_Состав_Структуры, filling
 * it with caller parameters and the results of SQL queries. GenerateXml loads the whole template
 * tree for one structure first, with GetElements and GetAttributes recursing down from parent 0,
 * and then WriteDocument walks the tree through WriteElement, which recurses into children. Each
 * element first passes CheckConditions, and then its name and value go through Substitute, which
 * replaces {parameter}, [field] and {"text"} tokens or evaluates &any, &count and &sum queries.
 * Collection elements run their value as SQL and write their children once per returned row,
 * passing that row down as the source for [field] tokens.
 */
#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using GaldaTix.Utils;
using GaldaTix.Utils.Db;

#endregion

namespace GaldaTix.MarketExchange
{
    /// <summary>
    /// Тип элемента в структуре описания XML
    /// </summary>
    public enum ElementType
    {
        /// <summary>
        /// Неизвестный тип
        /// </summary>
        Неизвестно = 0,

        /// <summary>
        /// Аттрибут элемента
        /// </summary>
        Аттрибут = 1,

        /// <summary>
        /// Элемент
        /// </summary>
        Сущность = 2,

        /// <summary>
        /// Комментарий
        /// </summary>
        Комментарий = 3,

        /// <summary>
        /// Набор элементов
        /// </summary>
        Коллекция = 4
    }

    /// <summary>
    /// Параметр генератора XML
    /// </summary>
    public class MarketXmlParameter
    {
        /// <summary>
        /// Конструктор
        /// </summary>
        /// <param name="name">Имя параметра</param>
        /// <param name="value">Значение параметра</param>
        public MarketXmlParameter(string name, object value = null)
        {
            // Name is matched exactly and case-sensitively against {name} tokens by
            // ParameterValue. Value goes through FormatValue, so float, double, decimal and
            // DateTime values follow the element's Format.
            Name = name;
            Value = value;
        }

        /// <summary>
        /// Имя параметра
        /// </summary>
        public string Name;

        /// <summary>
        /// Значение параметра
        /// </summary>
        public object Value;
    }

    /// <summary>
    /// Базовый элемент структуры XML
    /// </summary>
    internal class MarketXmlObject
    {
        /// <summary>
        /// Record key from the column Код записи. It is read with an int unboxing cast, so the
        /// column must hold int values.
        /// </summary>
        public long Id;
        /// <summary>
        /// Parent record key. A NULL parent is read as 0, which is the level GetRootElements asks
        /// for.
        /// </summary>
        public long ParentId;
        /// <summary>
        /// Raw template text of the name. It may contain substitution tokens, which are resolved at
        /// write time.
        /// </summary>
        public string Name;
        /// <summary>
        /// Raw template text: the content of an entity, the value of an attribute, the text of a
        /// comment, or the SQL query of a collection.
        /// </summary>
        public string Value;
        /// <summary>
        /// Format passed to FormatValue: a .NET format string for float, double, decimal and
        /// DateTime values, or LEFT(n), UPPER or LOWER for other values. It is also the format of
        /// aggregate results.
        /// </summary>
        public string Format;

        /// <summary>
        /// Left and right operands of the condition, each substituted before the comparison. For
        /// BETWEEN the right operand holds "(low,high)".
        /// </summary>
        public string ConditionValue1;
        public string ConditionValue2;
        /// <summary>
        /// Comparison operator for CheckCondition, or FALSE or OFF to always hide the object. An
        /// empty value means there is no check.
        /// </summary>
        public string Condition;
        /// <summary>
        /// Empty, or LEN, LENGTH or LENGHT to compare the length of the left operand. Any other
        /// value makes the condition fail.
        /// </summary>
        public string ConditionFunction;
    }

    /// <summary>
    /// Элемент структуры XML
    /// </summary>
    internal class MarketXmlElement : MarketXmlObject
    {
        /// <summary>
        /// Decides how WriteElement treats the element. Аттрибут rows never reach this class
        /// because GetElements excludes them.
        /// </summary>
        public ElementType EltType;
        /// <summary>
        /// Filled by GetElements after the rows are read, so both lists are non-null for every
        /// loaded element, though they may be empty.
        /// </summary>
        public List<MarketXmlAttribute> Attributes;
        public List<MarketXmlElement> Children;
    }

    /// <summary>
    /// Атррибут структуры XML
    /// </summary>
    internal class MarketXmlAttribute : MarketXmlObject
    {
        /// <summary>
        /// A constant, because attribute rows are selected by their type and ReadAttribute does not
        /// read the type column.
        /// </summary>
        public const ElementType EltType = ElementType.Аттрибут;
    }

    /// <summary>
    /// Генератор файла XML по шаблону описанному в таблицах БД
    /// </summary>
    public class XmlGenerator
    {
        /// <summary>
        /// Инициирует новый экземпляр для генерация XML
        /// </summary>
        /// <param name="parameters">Список параметров</param>
        /// <param name="encoding">Кодировка</param>
        /// <param name="debugLog">Объект для вывода отладочных сообщений</param>
        /// <param name="decimalSeparator">Десятичный разделитель</param>
        public XmlGenerator(List<MarketXmlParameter> parameters, Encoding encoding, DebugLog debugLog,
            string decimalSeparator)
        {
            _debugLog = debugLog;
            _parameters = parameters;
            _encoding = encoding;
            // Clone gives a writable copy of the current culture's number format, so changing the
            // separator leaves the culture itself untouched.
            _numFmt = (NumberFormatInfo) NumberFormatInfo.CurrentInfo.Clone();
            // Both the number and currency separators are set. For example, "," makes 3.5 format
            // as "3,5" and lets "3,5" parse in comparisons; null or empty keeps the culture's
            // separator.
            if (!string.IsNullOrEmpty(decimalSeparator)) _numFmt.NumberDecimalSeparator = _numFmt.CurrencyDecimalSeparator = decimalSeparator;
        }

        /// <summary>
        /// Uses UTF-8 and a dot as the decimal separator.
        /// </summary>
        public XmlGenerator(List<MarketXmlParameter> parameters, DebugLog debugLog) : this(parameters, Encoding.UTF8, debugLog, ".")
        {
        }

        private readonly DebugLog _debugLog;
        private readonly List<MarketXmlParameter> _parameters;
        /// <summary>
        /// The field is static although each constructor sets it, so the separator of the most
        /// recently constructed generator is used by every instance, in both CheckCondition and
        /// FormatValue.
        /// </summary>
        private static NumberFormatInfo _numFmt;
        private readonly Encoding _encoding;

        /// <summary>
        /// Генерирует XML и заполняет поток
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="structureId">Код структуры</param>
        /// <param name="stream">Поток для записи</param>
        /// <returns>Удачно/неудачно</returns>
        public bool GenerateXml(SqlConnection cnn, int structureId, Stream stream)
        {
            try
            {
                // The whole template tree is loaded before anything is written. An empty root
                // level gives false, and nothing is written.
                List<MarketXmlElement> rstRoot = GetRootElements(cnn, structureId);
                if (rstRoot.Count == 0) return false;

                // Closing an XmlTextWriter also closes the underlying stream, so the caller's
                // stream is closed after this call, however the call ends.
                using (XmlTextWriter xmlWriter = new XmlTextWriter(stream, _encoding))
                    if (!WriteDocument(cnn, xmlWriter, rstRoot)) return false;
            }
            catch (Exception ex)
            {
                // Any exception, including database errors, is logged and reported as false
                // instead of being thrown.
                _debugLog.Print("GenerateXML : {0}", ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Генерирует XML и заполняет поток
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="structureId">Код структуры</param>
        /// <param name="fileName">имя файла для сохранения</param>
        /// <returns>Удачно/неудачно</returns>
        public bool GenerateXml(SqlConnection cnn, int structureId, string fileName)
        {
            try
            {
                // Only this overload reports the advanced-logging state.
                if (Service.ServiceUtils.IsAdvancedLogging)
                    _debugLog.Print($"XML Gen:  IsAdvancedLogging = true");

                List<MarketXmlElement> rstRoot = GetRootElements(cnn, structureId);
                if (rstRoot.Count == 0) return false;

                // The file is created only when the template has at least one root element. When
                // WriteDocument returns false, the partly written file is left in place.
                using (XmlTextWriter xmlWriter = new XmlTextWriter(fileName, _encoding))
                    if (!WriteDocument(cnn, xmlWriter, rstRoot)) return false;
            }
            catch (Exception ex)
            {
                _debugLog.Print("GenerateXML : {0}", ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Записывает XML
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="xmlWriter">Поток для записи</param>
        /// <param name="rstRoot">Коллекция элементов первого уровня</param>
        /// <returns>Удачно/неудачно</returns>
        private bool WriteDocument(SqlConnection cnn, XmlWriter xmlWriter, IEnumerable<MarketXmlElement> rstRoot)
        {
            // Root elements are written in order. The first one that reports failure stops the
            // document, and its end is not written.
            xmlWriter.WriteStartDocument();
            foreach (var elt in rstRoot)
                if (!WriteElement(cnn, xmlWriter, elt)) return false;
            xmlWriter.WriteEndDocument();
            xmlWriter.Flush();
            xmlWriter.Close();
            return true;
        }

        /// <summary>
        /// Возвращает коллекцию элементов первого уровня
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="structureId">Код структуры</param>
        private static List<MarketXmlElement> GetRootElements(SqlConnection cnn, int structureId)
        {
            // Root elements are the rows whose parent is NULL or 0.
            return GetElements(cnn, structureId, 0);
        }

        /// <summary>
        /// Возвращает коллекцию элементов по указанному родителю
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="structureId">Код структуры</param>
        /// <param name="parentId">Код родительского элемента</param>
        private static List<MarketXmlElement> GetElements(SqlConnection cnn, int structureId, long parentId)
        {
            List<MarketXmlElement> elements = new List<MarketXmlElement>();

            // Attribute rows are excluded here and loaded separately. Rows are ordered by
            // Очередность, with NULL treated as 999, and then by name, so unnumbered rows come
            // after rows numbered below 999.
            string sql =
                $"SELECT * FROM XML_Состав_Структуры (NOLOCK) WHERE [Тип элемента]<>{(int) ElementType.Аттрибут} AND ISNULL([Родитель],0)={parentId} AND [Код структуры]={structureId} ORDER BY ISNULL(Очередность,999), [Имя элемента]";

            // All rows are read, and the reader is closed, before the recursive queries below run
            // on the same connection.
            using (SqlDataReader rdr = cnn.ExecuteReader(sql))
                while (rdr.Read())
                {
                    MarketXmlElement elt = ReadElement(rdr);
                    elements.Add(elt);
                }

            // Depth-first loading: each element gets its attributes and then its whole subtree, at
            // a cost of two queries per element.
            foreach (var elt in elements)
            {
                elt.Attributes = GetAttributes(cnn, structureId, elt.Id); // Получим аттрибуты
                elt.Children = GetElements(cnn, structureId, elt.Id); // Получим детализацию
            }

            return elements;
        }

        /// <summary>
        /// Возвращает коллекцию аттрибутов элемента
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="structureId">Код структуры</param>
        /// <param name="parentId">Код родительского элемента</param>
        private static List<MarketXmlAttribute> GetAttributes(SqlConnection cnn, int structureId, long parentId)
        {
            List<MarketXmlAttribute> attributes = new List<MarketXmlAttribute>();

            // Uses the same ordering rule as GetElements. The parent is the owning element's
            // record key.
            string sql =
                $"SELECT * FROM XML_Состав_Структуры (NOLOCK) WHERE [Тип элемента]={(int) ElementType.Аттрибут} AND ISNULL([Родитель],0)={parentId} AND [Код структуры]={structureId} ORDER BY ISNULL(Очередность,999), [Имя элемента]";

            using (SqlDataReader rdr = cnn.ExecuteReader(sql))
                while (rdr.Read())
                {
                    var attr = ReadAttribute(rdr);
                    attributes.Add(attr);
                }

            return attributes;
        }

        /// <summary>
        /// Считывает строку с данными в объект элемента
        /// </summary>
        /// <param name="rdr">Строка из набора данных</param>
        /// <returns>Объект элемента</returns>
        private static MarketXmlElement ReadElement(IDataRecord rdr)
        {
            // NULL columns become empty strings through ToString, so Condition and
            // ConditionFunction are "" rather than null when unset.
            return new MarketXmlElement
            {
                Id = (int) rdr["Код записи"],
                EltType = (ElementType) rdr["Тип Элемента"],
                Name = rdr["Имя Элемента"].ToString(),
                Value = rdr["Значение элемента"].ToString(),
                Format = rdr["Формат"].ToString(),
                ParentId = (int) (rdr["Родитель"] as int? ?? 0),
                Condition = rdr["Условие Условие"].ToString(),
                ConditionValue1 = rdr["Условие Значение1"].ToString(),
                ConditionValue2 = rdr["Условие Значение2"].ToString(),
                ConditionFunction = rdr["Условие Функция1"].ToString()
            };
        }

        /// <summary>
        /// Считывает строку с данными в объект атррибута
        /// </summary>
        /// <param name="rdr">Строка из набора данных</param>
        /// <returns>Объект атррибута</returns>
        private static MarketXmlAttribute ReadAttribute(IDataRecord rdr)
        {
            // Reads the same columns as ReadElement except the type column.
            return new MarketXmlAttribute
            {
                Id = (int) rdr["Код записи"],
                Name = rdr["Имя Элемента"].ToString(),
                Value = rdr["Значение элемента"].ToString(),
                Format = rdr["Формат"].ToString(),
                ParentId = (int) (rdr["Родитель"] as int? ?? 0),
                Condition = rdr["Условие Условие"].ToString(),
                ConditionValue1 = rdr["Условие Значение1"].ToString(),
                ConditionValue2 = rdr["Условие Значение2"].ToString(),
                ConditionFunction = rdr["Условие Функция1"].ToString()
            };
        }

        /// <summary>
        /// Записывает элемент в XML
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="xmlWriter">Объект для записи XML</param>
        /// <param name="elt">Элемент для записи</param>
        /// <param name="fields">Поля записи - для подстановки значений</param>
        private bool WriteElement(SqlConnection cnn, XmlWriter xmlWriter, MarketXmlElement elt, SqlDataReader fields = null)
        {
            // For a collection the value is an SQL query, so it is substituted without the
            // element's format.
            bool bForEach = elt.EltType == ElementType.Коллекция;
            try
            {
                // A failed condition skips the element and its whole subtree, but it still counts
                // as success.
                if (!CheckConditions(cnn, elt, fields)) return true;

                // Comments use the raw name and value, with a space between them when a name is
                // present: Name "Note" and Value "x" give <!--Note x-->, with no tokens
                // substituted. Execution then reaches the switch, which has no comment case, and
                // returns true.
                if (elt.EltType == ElementType.Комментарий)
                    xmlWriter.WriteComment(string.Format("{0}{1}{2}", elt.Name, string.IsNullOrEmpty(elt.Name) ? "" : " ", elt.Value));

                string strName = Substitute(cnn, elt.Name, fields);
                string strValue = Substitute(cnn, elt.Value, fields, bForEach ? null : elt.Format);
                // Types with no case here, such as Неизвестно, write nothing and count as success.
                switch (elt.EltType)
                {
                    case ElementType.Сущность:
                        // The raw value decides the content. A non-empty value is written as
                        // escaped text and the children are ignored; otherwise the children are
                        // written with the same fields row, so nested elements inside a collection
                        // still see its current record. Child results are not checked, so a
                        // failing child does not stop its parent.
                        xmlWriter.WriteStartElement(strName);
                        // Запишем аттрибуты
                        if (elt.Attributes != null)
                            foreach (var attr in elt.Attributes)
                            {
                                // An attribute whose name substitutes to an empty string is
                                // skipped, so a name made of a single token can switch the
                                // attribute off.
                                string attrName = Substitute(cnn, attr.Name, fields);
                                if (!string.IsNullOrEmpty(attrName))
                                {
                                    var attrValue = Substitute(cnn, attr.Value, fields, attr.Format);
                                    if (attrValue != null)
                                        xmlWriter.WriteAttributeString(attrName, attrValue);
                                }
                            }

                        // Запишем содержимое
                        if (elt.Value.Length > 0) xmlWriter.WriteString(strValue);
                        else if (elt.Children != null)
                            foreach (var child in elt.Children)
                                WriteElement(cnn, xmlWriter, child, fields);
                        xmlWriter.WriteEndElement();
                        return true;

                    case ElementType.Коллекция:
                        if (string.IsNullOrEmpty(strValue)) return true; // Запроса нет - ничего делать не надо
                        // Without a name, each row's children are written straight into the parent
                        // with no wrapper element.
                        if (!string.IsNullOrEmpty(strName)) xmlWriter.WriteStartElement(strName);

                        // Для каждой записи запроса элемента запишем детализацию, параметром передадим текущую запись
                        try
                        {
                            // Each returned row is passed as fields to every child, so [field]
                            // tokens in the subtree resolve against that row. An inner collection
                            // replaces that row with its own rows for its own subtree.
                            using (SqlCommand cm = new SqlCommand(strValue, cnn))
                            {
                                using (SqlDataReader rdrFields = cm.ExecuteReader())
                                while (rdrFields.Read())
                                    foreach (var child in elt.Children)
                                        WriteElement(cnn, xmlWriter, child, rdrFields);
                            }
                        }
                        catch (Exception ex)
                        {
                            // On a query error the wrapper element is still closed, so the
                            // writer's nesting stays balanced, and false is returned to the
                            // caller.
                            _debugLog.Print("GenerateXML : Ошибка получения данных для коллекции сущностей '{0}' : {1}", strName, ex);
                            if (!string.IsNullOrEmpty(strName)) xmlWriter.WriteEndElement();
                            return false;
                        }
                        if (!string.IsNullOrEmpty(strName)) xmlWriter.WriteEndElement();
                        return true;
                }
            }
            catch (Exception ex)
            {
                // Logs the raw name, because the error may have come from substitution itself.
                _debugLog.Print("GenerateXML : Ошибка записи элемента '{0}' : {1}", elt.Name, ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Проверяет условия для объекта
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="elt">Объект структуры XML</param>
        /// <param name="fields">Параметр запроса</param>
        private bool CheckConditions(SqlConnection cnn, MarketXmlObject elt, SqlDataReader fields)
        {
            // An object with no condition is always written.
            if (string.IsNullOrEmpty(elt.Condition)) return true;
            // FALSE and OFF, in any letter case, switch the object off before any operand is
            // evaluated.
            switch (elt.Condition.ToUpper())
            {
                case "FALSE":
                case "OFF":
                    return false;
            }
            try
            {
                // Both operands are substituted against the current row, so a condition can
                // compare field values, parameters or aggregate results.
                string strValue1 = Substitute(cnn, elt.ConditionValue1, fields);
                string strValue2 = Substitute(cnn, elt.ConditionValue2, fields);
                switch (elt.ConditionFunction.ToUpper())
                {
                    case "":
                        break;
                    case "LEN":
                    case "LENGTH":
                    case "LENGHT":
                        // Example: with LEN, the operand "abc" becomes "3", which CheckCondition
                        // then compares numerically with, say, "2" under ">".
                        strValue1 = strValue1.Length.ToString(CultureInfo.InvariantCulture);
                        break;
                    default:
                        // An unknown function fails the condition and hides the object.
                        return false;
                }
                // With advanced logging on, the log is passed down so that the inner checks of
                // BETWEEN are logged as well.
                bool result = CheckCondition(elt.Condition, strValue1, strValue2, Service.ServiceUtils.IsAdvancedLogging ? _debugLog : null);
                if (Service.ServiceUtils.IsAdvancedLogging)
                    _debugLog.Print("GenerateXML.CheckCondition : '{0}' {1} '{2}' = {3}", strValue1, elt.Condition, strValue2, result);
                return result;
            }
            catch (Exception ex)
            {
                // An error during evaluation hides the object instead of stopping the document.
                _debugLog.Print("GenerateXML : Ошибка проверки условий для элемента '{0}' : {1}", elt.Name, ex);
                return false;
            }
        }

        /// <summary>
        /// Проверяет условие
        /// </summary>
        /// <param name="condition">Проверяемое условие</param>
        /// <param name="value1">Значение 1</param>
        /// <param name="value2">Значение 2</param>
        /// <param name="debugLog">Объект для вывода отладочных сообщений</param>
        private static bool CheckCondition(string condition, string value1, string value2, DebugLog debugLog = null)
        {
            double dbl1, dbl2;
            NumberFormatInfo nf = _numFmt;
            debugLog?.Print("GenerateXML.CheckCondition : '{0}' {1} '{2}'", value1, condition, value2);
            // The operator match ignores letter case, so "equals" and "EQUALS" mean the same.
            switch (condition.ToUpper())
            {
                case "=":
                case "==":
                case "EQUALS":
                    // Equality is an ordinal string comparison, so "1.0" and "1" are not equal.
                    return (string.Compare(value1, value2, StringComparison.Ordinal) == 0);

                case "!=":
                case "<>":
                    return (string.Compare(value1, value2, StringComparison.Ordinal) != 0);

                case "<":
                    // Ordering operators compare as numbers when both operands parse with the
                    // configured separator, and as ordinal strings otherwise. "10" > "9" is true
                    // numerically, but "10a" > "9" is false because '1' sorts before '9'.
                    if (double.TryParse(value1, NumberStyles.Number, nf, out dbl1)
                        && double.TryParse(value2, NumberStyles.Number, nf, out dbl2))
                        return (dbl1 < dbl2);
                    return (string.Compare(value1, value2, StringComparison.Ordinal) < 0);

                case ">":
                    if (double.TryParse(value1, NumberStyles.Number, nf, out dbl1)
                        && double.TryParse(value2, NumberStyles.Number, nf, out dbl2))
                        return (dbl1 > dbl2);
                    return (string.Compare(value1, value2, StringComparison.Ordinal) > 0);

                case "<=":
                    if (double.TryParse(value1, NumberStyles.Number, nf, out dbl1)
                        && double.TryParse(value2, NumberStyles.Number, nf, out dbl2))
                        return (dbl1 <= dbl2);
                    return (string.Compare(value1, value2, StringComparison.Ordinal) <= 0);

                case ">=":
                    if (double.TryParse(value1, NumberStyles.Number, nf, out dbl1)
                        && double.TryParse(value2, NumberStyles.Number, nf, out dbl2))
                        return (dbl1 >= dbl2);
                    return (string.Compare(value1, value2, StringComparison.Ordinal) >= 0);


                case "CONTAINS":
                    // Contains is an ordinal, case-sensitive substring test.
                    return (value1.Contains(value2));
                case "!CONTAINS":
                    return (!value1.Contains(value2));

                case "BETWEEN":
                    // The right operand must hold "(low,high)". The lazy groups take low up to the
                    // first comma and high up to the next closing bracket. Example: value1 "15"
                    // and value2 "( 10, 20 )" give " 10" and " 20", which parse despite the
                    // spaces, so 15 >= 10 and 15 <= 20 make the result true.
                    Regex rx = new Regex(@"(\s)*\((?<VALUE1>.*?),(?<VALUE2>.*?)\)(\s)*");
                    Match match = rx.Match(value2);
                    // Without a bracketed pair the condition fails.
                    if (!match.Success) return false;

                    string str1 = match.Groups["VALUE1"].Value;
                    string str2 = match.Groups["VALUE2"].Value;

                    return (CheckCondition(">=", value1, str1, debugLog) && CheckCondition("<=", value1, str2, debugLog));
            }
            // An unrecognised operator, such as TRUE, passes.
            return true;
        }

        /// <summary>
        /// Возвращает значение строки со всеми подставленными значениями полей и переменных
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="value">Строка, содержащая подстановки</param>
        /// <param name="fields">Параметры, из которых берутся значения для подстановки полей</param>
        /// <param name="format">Форматирование значения полей</param>
        private string Substitute(SqlConnection cnn, string value, SqlDataReader fields, string format = null)
        {
            // Null or empty input gives an empty string.
            if (string.IsNullOrEmpty(value)) return "";
            string strValue = value;
            // When any aggregate marker is present, the whole string goes to
            // AggregateFunctionExecute and its result replaces the string. The markers are tried
            // in this order, and tokens outside the aggregate expression are not substituted.
            foreach (var font in new[] {"&any", "&count", "&sum"})
                if (strValue.Contains(font))
                {
                    strValue = AggregateFunctionExecute(cnn, strValue, font, fields, format);
                    return strValue;
                }

            // Targets come back from left to right, with positions in this string. Text between
            // targets is copied unchanged.
            var targets = SubstitutionTarget.AnalyseString(strValue);
            var sb = new StringBuilder();
            var idx = 0;
            foreach (var target in targets)
            {
                if (target.StartIndex > idx) sb.Append(strValue.Substring(idx, target.StartIndex - idx));
                switch (target.TargetType)
                {
                    case SubstitutionTarget.SubstitutionTargetType.ConstString:
                        // A {"..."} target emits its content literally, which allows text that
                        // contains braces or brackets: {"[x]"} gives [x].
                        sb.Append(target.Content);
                        break;
                    case SubstitutionTarget.SubstitutionTargetType.Parameter:
                        sb.Append(ParameterValue(target.Content, format));
                        break;
                    case SubstitutionTarget.SubstitutionTargetType.Field:
                        sb.Append(FieldValue(target.Content, fields, format));
                        break;
                }
                // EndIndex is -1 for a target that ends the string, which stops the tail copy
                // below. Example: for "a[x]b" the method copies "a", then the field value, then
                // "b" from index 4; for "a[x]" nothing follows the field value.
                idx = target.EndIndex;
            }
            // A string with no complete token, such as "a[b", is copied whole because idx is still
            // 0.
            if (idx > -1 && idx < strValue.Length) sb.Append(strValue.Substring(idx));
            strValue = sb.ToString();
            return strValue;
        }

        /// <summary>
        /// Форматирует значение по спецификации форматирования
        /// </summary>
        /// <param name="value">Значение</param>
        /// <param name="format">Формат</param>
        static private string FormatValue(object value, string format)
        {
            // A null format behaves like an empty one. A null value, such as a parameter set
            // without a value, gives an empty string.
            if (format == null) format = "";
            if (value == null) return "";

            // Float, double and decimal values use the element's format with the configured
            // separator: 3.14159 with format "0.00" and separator "," gives "3,14".
            if (value is float)
            {
                float f = (float)value;
                return f.ToString(format, _numFmt);
            }
            if (value is double)
            {
                double f = (double)value;
                return f.ToString(format, _numFmt);
            }
            if (value is decimal)
            {
                decimal f = (decimal)value;
                return f.ToString(format, _numFmt);
            }
            if (value is DateTime)
            {
                var dt = (DateTime)value;
                // Dates use the format with the current culture, not with the configured number
                // format.
                return dt.ToString(format);
            }

            // Other values, integers and strings included, are converted with ToString, so numeric
            // format strings do not apply to them. NUL characters are removed first, because XML
            // cannot carry them.
            if (!IsValidXmlString(value.ToString()))
            {
                value = RemoveInvalidXmlChars(value.ToString());
            }

            int n;
            // Only the prefixes LEFT(n), UPPER and LOWER are recognised, ignoring case. LEFT needs
            // a number between the brackets, so LEFT(10) passes 10 to EnsureMaxLength; without a
            // number the value is returned unchanged.
            if (format.Length > 3 && format.Substring(0, 4).ToUpper() == "LEFT" &&
                int.TryParse(format.ValueBetween("(", ")"), out n))
                return value.ToString().EnsureMaxLength(n);
            if (format.Length > 4 && format.Substring(0, 5).ToUpper() == "UPPER")
                return value.ToString().ToUpper();
            if (format.Length > 4 && format.Substring(0, 5).ToUpper() == "LOWER")
                return value.ToString().ToLower();
            return value.ToString();
        }

        private static string RemoveInvalidXmlChars(string text)
        {
            return text.Replace("\0", string.Empty);
        }

        /// <summary>
        /// Only the NUL character is treated as invalid here.
        /// </summary>
        private static bool IsValidXmlString(string text)
        {
            return !text.Contains("\0");
        }

        /// <summary>
        /// Выполняет вычисления для функции агрегирования
        /// </summary>
        /// <param name="cnn">Подключение к БД МС SQL</param>
        /// <param name="value">Строка, содержащая функцию агрегирования</param>
        /// <param name="function">Функция агрегирования</param>
        /// <param name="fields">Поля записи, передаваемые в запрос</param>
        /// <param name="format">Форматирование результата</param>
        private string AggregateFunctionExecute(SqlConnection cnn, string value, string function, SqlDataReader fields, string format = "")
        {
            // Получим параметры функции
            Regex rx = new Regex(@".*" + function + @"\s*\[(?<FIELD>.*)]\s*in\s*(?<QUERY>.*)\s*");
            // The expected form is <function> [field] in <query>, for example "&sum [Сумма] in
            // SELECT Сумма FROM T WHERE Id=[Id]". Any text before the function is discarded. The
            // greedy field group stops at the last ']' that is followed by "in", so [Id] at the
            // end stays part of the query.
            Match match = rx.Match(value);
            // A string that does not match this form gives an empty string.
            if (!match.Success) return "";
            string strField = match.Groups["FIELD"].Value;
            string strSql = match.Groups["QUERY"].Value;
            // [field] and {parameter} tokens in the query are filled in first, from the current
            // row and the parameters, which ties the aggregate to the enclosing collection record.
            strSql = Substitute(cnn, strSql, fields);

            // Вычислим функцию
            using (SqlDataReader rdr = cnn.ExecuteReader(strSql))
            {
                // A closed reader or an empty result gives "0" for every function, &any included.
                if (rdr.IsClosed) return "0";
                if (!rdr.HasRows) return "0";

                // With [*] only the presence of rows matters: &any gives "1", &count gives the
                // number of rows, and &sum gives an empty string.
                if (strField == "*")
                {
                    switch (function)
                    {
                        case "&any":
                            return "1";
                        case "&count":
                            int count = 0;
                            while (rdr.Read()) count++;
                            return count.ToString(CultureInfo.InvariantCulture);
                    }
                    return "";
                }
                double lCount = 0;
                // Rows whose field is NULL are skipped. Example: values 10.5, NULL and 2 give "2"
                // for &count and "12.5" for &sum; &any returns "1" at the first non-null value, or
                // "0" when every value is NULL. A missing column throws, and the exception reaches
                // the catch in WriteElement or CheckConditions.
                while (rdr.Read())
                    if ((rdr[strField] != null) && !(rdr[strField] is DBNull))
                        switch (function)
                        {
                            case "&any":
                                return "1";
                            case "&count":
                                lCount++;
                                break;
                            case "&sum":
                                lCount += Convert.ToDouble(rdr[strField]);
                                break;
                        }
                // The result uses the element's format with the current culture, not with the
                // configured separator.
                return lCount.ToString(format);
            }
        }

        /// <summary>
        /// Возвращает строковое значение параметра
        /// </summary>
        /// <param name="paramName">Наименование параметра</param>
        /// <param name="format">Параметры форматирования</param>
        private string ParameterValue(string paramName, string format = null)
        {
            // Parameter names must match exactly, including letter case, and the first duplicate
            // wins. A missing parameter is logged and gives an empty string.
            for (int i = 0; i < _parameters.Count; i++)
                if (_parameters[i].Name == paramName)
                    return FormatValue(_parameters[i].Value, format);
            _debugLog.Print("Не удается найти параметр '{0}' для подстановки значения.", paramName);
            return "";
        }

        /// <summary>
        /// Возвращает строковое значение поля
        /// </summary>
        /// <param name="fieldName">Имя поля</param>
        /// <param name="fields">запись (параметр запроса)</param>
        /// <param name="format">Параметры форматирования</param>
        private string FieldValue(string fieldName, IDataRecord fields, string format = null)
        {
            try
            {
                // Outside a collection fields is null, so every [name] token fails here. Both
                // failure paths keep the token text, so [Price] stays "[Price]" in the output. An
                // unknown column on a real row is returned silently; other errors are logged.
                return FormatValue(fields[fieldName], format);
            }
            catch (IndexOutOfRangeException)
            {
                return $"[{fieldName}]";
            }
            catch (Exception ex)
            {
                _debugLog.Print("Не удается найти поле '{0}' для подстановки значения. {1}", fieldName, ex);
                return $"[{fieldName}]";
            }
        }

        /// <summary>
        /// One token found by AnalyseString: its type, the content between its boundaries, and its
        /// position in the string being substituted.
        /// </summary>
        private class SubstitutionTarget
        {
            public enum SubstitutionTargetType
            {
                /// <summary>
                /// Each token type carries its opening and closing text, which AnalyseString reads
                /// through reflection.
                /// </summary>
                [BoundaryAttribute("{\"", "\"}")]
                ConstString,

                [BoundaryAttribute("{", "}")]
                Parameter,

                [BoundaryAttribute("[", "]")]
                Field
            }

            private class BoundaryAttribute : Attribute
            {
                public readonly string Open;
                public readonly string Close;

                public BoundaryAttribute(string open, string close)
                {
                    Open = open;
                    Close = close;
                }
            }

            /// <summary>
            /// StartIndex and EndIndex are positions in the whole string passed to Substitute.
            /// EndIndex is exclusive, or -1 when the token ends that string.
            /// </summary>
            public int StartIndex;
            public int EndIndex;
            public SubstitutionTargetType TargetType;
            public string Content;

            private static BoundaryAttribute GetBoundaryAttribute(SubstitutionTargetType val)
            {
                // Reads the BoundaryAttribute on the enum member. All three members declare one,
                // so AnalyseString uses the result without a null check.
                var attributes = (BoundaryAttribute[])typeof(SubstitutionTargetType).GetMember(val.ToString())[0].GetCustomAttributes(typeof(BoundaryAttribute), false);
                return attributes.Length == 0 ? null : attributes[0];
            }

            public static List<SubstitutionTarget> AnalyseString(string str)
            {
                return AnalyseString(str, 0);
            }

            private static List<SubstitutionTarget> AnalyseString(string str, int indexIncrement)
            {
                var result = new List<SubstitutionTarget>();
                var indexes = new Dictionary<SubstitutionTargetType, int>();
                // Finds the first occurrence of each type's opener in the text still to be
                // scanned.
                foreach (SubstitutionTargetType val in Enum.GetValues(typeof(SubstitutionTargetType)))
                    indexes[val] = str.IndexOf(GetBoundaryAttribute(val).Open, StringComparison.Ordinal);
                var minIdx = new KeyValuePair<SubstitutionTargetType, int>(SubstitutionTargetType.ConstString, str.Length);
                // The earliest opener wins. The comparison is strict, so when two openers share a
                // position, as "{\"" and "{" do, the entry met first in the enumeration is kept.
                foreach (var idx in indexes) if ((idx.Value >= 0) && (idx.Value < minIdx.Value)) minIdx = idx;

                var startIdx = minIdx.Value;
                // When no opener is found, minIdx stays at str.Length and the scan ends.
                if ((startIdx < 0) || (startIdx == str.Length))
                    return result;

                // Нашли очередное вхождение значения подстановки
                var att = GetBoundaryAttribute(minIdx.Key);
                var a = startIdx + att.Open.Length;
                // The closer is searched from the opener itself. An opener with no closer ends the
                // scan and leaves the rest as plain text. Example: for {"ab"} the opener is at 0,
                // the content starts at 2 and the closer is at 4, so Content is "ab" and EndIndex
                // is 6.
                var b = str.IndexOf(att.Close, startIdx, StringComparison.Ordinal);
                if (b < 0) return result;
                var endIdx = b + att.Close.Length;

                // Выделим очередное подставляемое значение
                var item = new SubstitutionTarget
                {
                    StartIndex = startIdx + indexIncrement,
                    EndIndex = endIdx + indexIncrement,
                    TargetType = minIdx.Key,
                    Content = str.Substring(a, b - a)
                };
                result.Add(item);
                // Если остался непроанализированный хвост, то проанализируем его
                if (endIdx < str.Length)
                {
                    var tail = str.Substring(endIdx);
                    // The tail is scanned recursively with its offset added, so the indexes stay
                    // relative to the whole string.
                    result.AddRange(AnalyseString(tail, endIdx + indexIncrement));
                }
                else item.EndIndex = -1;

                return result;
            }
        }
    }
}
