/*
 * Stores a list of LogPreorder entries and reads and writes it as a flat series of child elements.
 * Each child is named after the entry's ElementName, XML-encoded, with Status in a status
 * attribute and Value as its text. ConfirmationslogXml uses it for both its lists, and
 * XmlSerializer writes the wrapper element around it.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    public class LogPreorders : List<LogPreorder>, IXmlSerializable
    {
        private const string StatusAttrName = "status";

        public LogPreorders(){}

        public LogPreorders(IEnumerable<LogPreorder> collection) : base(collection){}

        XmlSchema IXmlSerializable.GetSchema()
        {
            return null;
        }

        /// <summary>
        /// An empty wrapper element is consumed and leaves the list as it was; otherwise children
        /// are read until the first node that isn't an element, normally the wrapper's end tag.
        /// </summary>
        void IXmlSerializable.ReadXml(XmlReader reader)
        {
            if (reader.IsEmptyElement)
            {
                reader.Read();
                return;
            }

            reader.ReadStartElement();
            while (reader.NodeType == XmlNodeType.Element)
            {
                // Undoes EncodeName from WriteXml, so a name that had to be escaped when written
                // comes back as it was.
                string elementName = XmlConvert.DecodeName(reader.Name);
                if (!string.IsNullOrEmpty(elementName))
                {
                    string elementValue;
                    bool elementIsSend = false;
                    if (reader.HasAttributes)
                    {
                        string elementIsSendStr = reader.GetAttribute(StatusAttrName);
                        // Only exactly "True" or "true" set the flag; a missing attribute or "1"
                        // reads as false.
                        elementIsSend = (elementIsSendStr == @"True") || (elementIsSendStr == @"true");
                    }
                    // An empty child gives "" rather than null, and both branches leave the reader
                    // on the next sibling.
                    if (reader.IsEmptyElement)
                    {
                        elementValue = string.Empty;
                        reader.Read();
                    }
                    else 
                        elementValue = reader.ReadElementContentAsString();
                    var item = new LogPreorder
                    {
                        ElementName = elementName,
                        Status = elementIsSend,
                        Value = elementValue,
                    };
                    Add(item);
                }
                else
                    reader.Skip();
            }
            // Consumes the wrapper's end tag so that XmlSerializer continues after this list.
            reader.ReadEndElement();
        }

        /// <summary>
        /// A null or empty Value writes an empty element, which reads back as "".
        /// </summary>
        void IXmlSerializable.WriteXml(XmlWriter writer)
        {
            foreach (var item in this)
            {
                writer.WriteStartElement(XmlConvert.EncodeName(item.ElementName));
                writer.WriteAttributeString(StatusAttrName, item.Status.ToString());
                if (!string.IsNullOrEmpty(item.Value))
                    writer.WriteValue(item.Value);
                writer.WriteEndElement();
            }
        }

    }
}
