/*
 * One confirmation entry: an element name, a sent flag and a text value. Equality depends only on
 * ElementName, and the hash is the name's hash times 397, or 0 for a null name, so equal entries
 * always have equal hashes.
 */
using System.Xml.Serialization;
namespace GaldaTix.ChicagoExchangeUtils.Import
{
    [XmlRoot(ElementName = "confirmation")]
    public class LogPreorder
    {
        public string ElementName;
        public bool Status;
        public string Value;

        public bool Equals(LogPreorder obj)
        {
            return string.Equals(ElementName, obj.ElementName);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            return Equals((LogPreorder)obj);
        }

        public override int GetHashCode()
        {
            return (ElementName != null ? ElementName.GetHashCode() : 0) * 397;
        }
    }
}
