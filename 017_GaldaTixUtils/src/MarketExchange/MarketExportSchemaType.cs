/*
 * A type-safe enumeration of export kinds. Five static instances each pair a Values number with a
 * display name, and the private constructor registers each one by name. The explicit cast from
 * string looks names up in that registry, which is how MarketExportSchema turns its stored text
 * into a kind. The == operator and Equals compare by Value. Equals also accepts a raw Values
 * number or a display-name string.
 */
namespace GaldaTix.Utils.MarketExchange
{
    using System;
    using System.Collections.Generic;

    public sealed class MarketExportSchemaType
    {
        public enum Values
        {
            /// <summary>Экспорт документов в Excel</summary>
            DocumentsToExcel = 1,

            /// <summary>Экспорт отчетов в Excel</summary>
            ReportsToExcel = 2,

            /// <summary>Экспорт документов в XML</summary>
            DocumentsToXml = 3,

            /// <summary>Экспорт документов в TMS</summary>
            DocumentsToTms = 4,

            /// <summary>Экспорт маршрутных листов в TMS</summary>
            RoutesToTMS = 5
        }

        private readonly string _name;

        public readonly Values Value;

        /// <summary>
        /// Must be declared before the five instances. Static initializers run in textual order,
        /// and each constructor writes into this dictionary.
        /// </summary>
        private static readonly Dictionary<string, MarketExportSchemaType> Instance = new Dictionary<string, MarketExportSchemaType>();

        public static readonly MarketExportSchemaType DocsToExcel = new MarketExportSchemaType(Values.DocumentsToExcel, "Экспорт документов в Excel и DBF");

        public static readonly MarketExportSchemaType ReportsToExcel = new MarketExportSchemaType(Values.ReportsToExcel, "Экспорт отчетов в Excel и DBF");

        public static readonly MarketExportSchemaType DocumentsToXml = new MarketExportSchemaType(Values.DocumentsToXml, "Экспорт документов в XML");

        public static readonly MarketExportSchemaType DocumentsToTms = new MarketExportSchemaType(Values.DocumentsToTms, "Экспорт документов в TMS");

        public static readonly MarketExportSchemaType RoutesToTMS = new MarketExportSchemaType(Values.RoutesToTMS, "Экспорт маршрутных листов в TMS");

        /// <summary>
        /// Creates an item and registers it by name for the cast from string.
        /// </summary>
        /// <param name="value">Value for the set enum item</param>
        /// <param name="name">Name of the enum item</param>
        private MarketExportSchemaType(Values value, string name)
        {
            _name = name;
            this.Value = value;
            // Registers the instance by its display name. A repeated name would replace the
            // earlier entry.
            MarketExportSchemaType.Instance[name] = this;
        }

        /// <summary>Для более удобной работы</summary>
        public override string ToString()
        {
            return _name;
        }

        /// <summary>Cast from string</summary>
        public static explicit operator MarketExportSchemaType(string str)
        {
            MarketExportSchemaType result;
            if (Instance.TryGetValue(str, out result))
            {
                return result;
            }

            throw new InvalidCastException();
        }

        #region Conventional overrides

        /// <summary>
        /// The null checks go back through these overloaded operators but still finish. With st2
        /// null, st2 != null evaluates null == null, which ReferenceEquals answers as true, so the
        /// result is false. With st1 set and st2 null, the method returns false.
        /// </summary>
        public static bool operator ==(MarketExportSchemaType st1, MarketExportSchemaType st2)
        {
            if (ReferenceEquals(st1, st2))
            {
                return true;
            }

            return st2 != null && st1 != null && st1.Value == st2.Value;
        }

        public static bool operator !=(MarketExportSchemaType st1, MarketExportSchemaType st2)
        {
            return !(st1 == st2);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            if (obj == null)
            {
                return false;
            }

            // Lets an instance compare equal to a bare Values number, e.g.
            // DocsToExcel.Equals(Values.DocumentsToExcel) is true.
            if (obj is Values)
            {
                return this.Value == (Values)obj;
            }

            // A string matches the display name exactly, not the Values member name.
            if (obj is string)
            {
                return this._name == (string)obj;
            }

            MarketExportSchemaType st = obj as MarketExportSchemaType;
            if (st == null)
            {
                return false;
            }

            return this.Value == st.Value;
        }

        /// <summary>
        /// Uses the reference hash. Only the five static fields create instances, each with a
        /// different Value, so two instances with the same Value are the same object and share this
        /// hash.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        #endregion Conventional overrides
    }
}
