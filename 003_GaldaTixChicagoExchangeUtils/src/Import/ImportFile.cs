/*
 * Root of an import file: a <documents> element whose <preorders> list holds <preorder> elements,
 * each deserialized into an ImportDocument and added to the get-only list.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    [XmlRoot(ElementName = "documents")]
    public sealed class ImportFile
    {
        private readonly List<ImportDocument> _preorders = new List<ImportDocument>();

        [XmlArray(ElementName = "preorders")]
        [XmlArrayItem(ElementName = "preorder")]
        public List<ImportDocument> Preorders
        {
            get { return _preorders; }
        }
    }
}
