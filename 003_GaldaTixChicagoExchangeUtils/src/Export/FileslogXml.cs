/*
 * Root object for XmlSerializer of a <fileslog> file holding two lists of LogDocument entries, one
 * under <chicago> and one under <client>. Each list reads and writes its own entries through
 * LogDocuments. Static readers take a file path or a TextReader, and the writers take a file path
 * or a TextWriter.
 */
using System.IO;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Export
{
    [XmlRoot(ElementName = "fileslog")]
    public class FileslogXml
    {
        [XmlElement(ElementName = "chicago")]
        public LogDocuments Chicago;

        [XmlElement(ElementName = "client")]
        public LogDocuments Client;

        /// <summary>
        /// Creates Client on first use. Entries match by ElementName alone, so an entry already
        /// present keeps its Status and Value and the new item is dropped; Chicago is never
        /// touched.
        /// </summary>
        public void ClientAddNew(LogDocument item)
        {
            bool added = false;
            if (Client != null)
            {
                foreach (LogDocument thisItem in Client)
                {
                    if (thisItem.ElementName == item.ElementName)
                    {
                        added = true;
                        break;
                    }
                }
            }
            else
                Client = new LogDocuments();

            if (!added)
                Client.Add(item);
        } 

        #region Read\Write XML

        /// <summary>
        /// A new serializer is created on each call, and the file stream is closed once
        /// deserializing finishes; a missing file makes File.OpenRead throw.
        /// </summary>
        public static FileslogXml ReadFromXML(string filepath)
        {
            var ser = new XmlSerializer(typeof(FileslogXml));
            using (var reader = File.OpenRead(filepath))
            {
                return (FileslogXml)ser.Deserialize(reader);
            }
        }

        public static FileslogXml ReadFromXML(TextReader reader)
        {
            var ser = new XmlSerializer(typeof(FileslogXml));
            return (FileslogXml)ser.Deserialize(reader);
        }

        /// <summary>
        /// File.Create overwrites any existing file with the same name.
        /// </summary>
        public void WriteToXML(string filename)
        {
            var ser = new XmlSerializer(typeof(FileslogXml));
            using (var stream = File.Create(filename))
            {
                ser.Serialize(stream, this);
            }
        }


        /// <summary>
        /// The writer is neither flushed nor closed here; that is left to the caller.
        /// </summary>
        public void WriteToXML(TextWriter writer)
        {
            var ser = new XmlSerializer(typeof(FileslogXml));
            ser.Serialize(writer, this);
        }

        #endregion Read Write XML
    }
}
