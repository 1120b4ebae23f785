/*
 * Wraps a bool so that XmlSerializer can read it from loose text and write it as "1" or "0".
 * "True", "true" and "1" read as true; any other text, an empty element or the end of input reads
 * as false. An implicit conversion builds it from a bool, and ToBool returns the value.
 */
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    public class BooleanChicago : IXmlSerializable
    {
        public BooleanChicago(bool value)
        {
            _value = value;
        }

        public BooleanChicago()
        {
            _value = false;
        }

        public bool ToBool()
        {
            return _value;
        }

        public static implicit operator BooleanChicago(bool value)
        {
            return new BooleanChicago(value);
        }

        public XmlSchema GetSchema() // нужна дл€ использовани€ в XmlSerializer
        {
            return null;
        }

        /// <summary>
        /// The reader starts on the start tag. Read moves to the content, ReadString collects the
        /// text and the last Read consumes the end tag: &lt;deleted&gt;1&lt;/deleted&gt; gives
        /// true, &lt;deleted/&gt; gives false, and " true" with a space gives false because the
        /// match is exact.
        /// </summary>
        public void ReadXml(XmlReader reader) // нужна дл€ использовани€ в XmlSerializer
        {
            if (reader.IsEmptyElement)
            {
                _value = false;
                reader.Read();
                return;
            }
            reader.Read();
            if (reader.EOF)
            {
                _value = false;
                return;
            }
            switch (reader.ReadString())
            {
                case "True":
                    _value = true;
                    break;
                case "true":
                    _value = true;
                    break;
                case "1":
                    _value = true;
                    break;
                default:
                    _value = false;
                    break;
            }
            reader.Read();
        }

        public void WriteXml(XmlWriter writer) // нужна дл€ использовани€ в XmlSerializer
        {
            // This writes "1" or "0", while ToString gives "True" or "False", which is what
            // ImportDocument.ToString shows.
            var s = _value ? "1" : "0";
            writer.WriteString(s);
        }

        public override string ToString()
        {
            return _value.ToString();
        }

        private bool _value;
    }
}
