/*
 * One log entry: an element name, a sent flag and a text value. Equality and the hash code depend
 * only on ElementName, so two entries with the same name are equal even if their Status or Value
 * differ.
 */
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Export
{
    [XmlRoot(ElementName="documents")]
    public class LogDocument
    {
        public string ElementName;
        public bool Status;
        public string Value;

        protected bool Equals(LogDocument obj)
        {
            return string.Equals(ElementName, obj.ElementName);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            return Equals((LogDocument)obj);
        }

        public override int GetHashCode()
        {
            return ElementName == null ? 0 : ElementName.GetHashCode();
        }
    }
}
