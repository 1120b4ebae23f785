/*
 * Wraps a DateTime that XmlSerializer reads and writes as "yyyy-MM-dd HH:mm:ss", using a fixed
 * format object that doesn't depend on the machine's culture. Built without a value, it holds
 * 1900-01-01 at midnight. An implicit conversion builds it from a DateTime, and ToDateTime returns
 * the value.
 */
using System;
using System.Globalization;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    public class DateTimeChicago : IXmlSerializable
    {
        /// <summary>
        /// ToString(Dfi) with no format string uses the general pattern, which is ShortDatePattern
        /// plus LongTimePattern, giving "yyyy-MM-dd HH:mm:ss". Parse with the same patterns also
        /// accepts a date alone, which reads as midnight.
        /// </summary>
        private static readonly DateTimeFormatInfo Dfi = new DateTimeFormatInfo
                                 {
                                     FullDateTimePattern = @"yyyy-MM-dd HH:mm:ss",
                                     LongDatePattern = @"yyyy-MM-dd",
                                     LongTimePattern = @"HH:mm:ss",
                                     ShortDatePattern = @"yyyy-MM-dd",
                                     ShortTimePattern = @"HH:mm:ss"
                                 };

        private DateTime _value;

        public DateTimeChicago(DateTime value)
        {
            _value = value;
        }

        public DateTimeChicago()
        {
            _value = new DateTime(1900, 1, 1);
        }

        public DateTime ToDateTime()
        {
            return _value;
        }

        public static implicit operator DateTimeChicago(DateTime value)
        {
            return new DateTimeChicago(value);
        }

        public XmlSchema GetSchema() // нужна дл€ использовани€ в XmlSerializer
        {
            return null;
        }

        /// <summary>
        /// Read moves into the element, ReadString takes its text and the last Read consumes the
        /// end tag. There is no empty-element branch like BooleanChicago's, and text that Parse
        /// can't read throws FormatException.
        /// </summary>
        public void ReadXml(XmlReader reader) // нужна дл€ использовани€ в XmlSerializer
        {
            reader.Read();
            string newString = reader.ReadString();
            _value = DateTime.Parse(newString, Dfi);
            reader.Read();
        }

        public void WriteXml(XmlWriter writer) // нужна дл€ использовани€ в XmlSerializer
        {
            // Writes the same pattern that ReadXml parses, so a value survives a round trip down
            // to the second.
            string s = _value.ToString(Dfi);
            writer.WriteString(s);
        }

        public override string ToString()
        {
            return _value.ToString(Dfi);
        }
    }
}
