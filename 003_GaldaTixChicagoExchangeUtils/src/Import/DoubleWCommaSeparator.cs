using System.Globalization;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    public class DoubleWCommaSeparator : IXmlSerializable
    {
        /// <summary>
        /// Only the decimal separator is set, so a point isn't recognised: parsing "1.5" throws
        /// FormatException.
        /// </summary>
        private static readonly NumberFormatInfo Nfi = new NumberFormatInfo
                                 {
                                     NumberDecimalSeparator = @","
                                 };

        private double _value;

        public DoubleWCommaSeparator(double d)
        {
            _value = d;
        }

        public DoubleWCommaSeparator()
        {
            _value = 0.0;
        }

        public static implicit operator DoubleWCommaSeparator(double value)
        {
            return new DoubleWCommaSeparator(value);
        }

        public double ToDouble()
        {
            return _value;
        }

        public XmlSchema GetSchema() // нужна дл€ использовани€ в XmlSerializer
        {
            return null;
        }

        /// <summary>
        /// Moves into the element, parses its text and consumes the end tag; no empty-element case
        /// is handled, so missing or unparsable text makes double.Parse throw.
        /// </summary>
        public void ReadXml(XmlReader reader) // нужна дл€ использовани€ в XmlSerializer
        {
            reader.Read();
            string newString = reader.ReadString();
            _value = double.Parse(newString, Nfi);
            reader.Read();
        }

        public void WriteXml(XmlWriter writer) // нужна дл€ использовани€ в XmlSerializer
        {
            // Writes with the same format object that ReadXml parses with, so a value written here
            // reads back to the same number.
            string s = _value.ToString(Nfi);
            writer.WriteString(s);
        }

        public override string ToString()
        {
            return _value.ToString(Nfi);
        }
    }
}
