/*
 * Root object for XmlSerializer of a <confirmationslog> file with two LogPreorders lists. The
 * field named Client maps to the <confirmations> element and Chicago maps to <chicago>. Each list
 * reads and writes its own entries. Static readers take a path or a TextReader, and the writers
 * take a path or a TextWriter.
 */
using System.IO;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    [XmlRoot(ElementName = "confirmationslog")]
    public class ConfirmationslogXml
    {
        [XmlElement(ElementName = "confirmations")]
        public LogPreorders Client;

        [XmlElement(ElementName = "chicago")]
        public LogPreorders Chicago;

        /// <summary>
        /// Creates Client on first use. Entries match by ElementName alone, so an existing
        /// confirmation with the same name keeps its Status and Value and the new item is dropped;
        /// Chicago is never touched.
        /// </summary>
        public void ClientAddNew(LogPreorder item)
        {
            bool added = false;
            if (Client != null)
            {
                foreach (LogPreorder thisItem in Client)
                {
                    if (thisItem.ElementName == item.ElementName)
                    {
                        added = true;
                        break;
                    }
                }
            }
            else
                Client = new LogPreorders();

            if (!added)
                Client.Add(item);
        } 

        #region READ\WRITE XML

        /// <summary>
        /// The file stream is closed once deserializing finishes; a missing file makes
        /// File.OpenRead throw.
        /// </summary>
        public static ConfirmationslogXml ReadFromXML(string filepath)
        {
            var ser = new XmlSerializer(typeof(ConfirmationslogXml));
            using (var reader = File.OpenRead(filepath))
            {
                return (ConfirmationslogXml)ser.Deserialize(reader);
            }
        }

        public static ConfirmationslogXml ReadFromXML(TextReader reader)
        {
            var ser = new XmlSerializer(typeof(ConfirmationslogXml));
            return (ConfirmationslogXml)ser.Deserialize(reader);
        }

        /// <summary>
        /// File.Create overwrites any existing file with the same name.
        /// </summary>
        public void WriteToXML(string filename)
        {
            var ser = new XmlSerializer(typeof(ConfirmationslogXml));
            using (var stream = File.Create(filename))
            {
                ser.Serialize(stream, this);
            }
        }

        /// <summary>
        /// The caller owns the writer and has to flush or close it.
        /// </summary>
        public void WriteToXML(TextWriter writer)
        {
            var ser = new XmlSerializer(typeof(ConfirmationslogXml));
            ser.Serialize(writer, this);
        }

        #endregion READ WRITE XML
    }
}
