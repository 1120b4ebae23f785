/*
 * One preorder from an import file. XmlSerializer fills its public fields from child elements with
 * the same names, and dates, flags and coordinates use wrapper types that accept the exchange's
 * text formats. The item lines come from a <body> element whose <item> children are added to a
 * get-only list. ToString builds a single line that lists the header fields followed by each item.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    [XmlRoot(ElementName = "preorder")]
    public sealed class ImportDocument
    {
        /// <summary>
        /// Created together with the object and never replaced; XmlSerializer fills a get-only
        /// collection property by adding to the list it returns, so Items depends on this list
        /// existing.
        /// </summary>
        private readonly List<ImportDocItem> _items = new List<ImportDocItem>();
        public string innercode;
        public string outercode;
        public DateTimeChicago date;
        public string docno;
        /// <summary>
        /// DefaultValue only lets XmlSerializer leave out a field equal to its default when
        /// writing; a missing element is never filled in on reading, so an absent int stays 0 and
        /// an absent string or wrapper stays null.
        /// </summary>
        [DefaultValue("False")]
        public BooleanChicago deleted;
        [DefaultValue(0)]
        public int firmcode;
        [DefaultValue("")]
        public string employeecode;
        [DefaultValue("")]
        public string employeelastname;
        [DefaultValue("")]
        public string employeefirstname;
        [DefaultValue("")]
        public string employeemiddlename;
        [DefaultValue(0)]
        public int buypointcode;
        public string comment;
        [DefaultValue(0)]
        public int buyercode;
        public DateTimeChicago deliverydate;
        [DefaultValue(0)]
        public int currencycode;
        [DefaultValue(0)]
        public int paytypecode;
        public BooleanChicago includevat;
        public DateTimeChicago crdate;
        [DefaultValue(0)]
        public int storecode;
        [DefaultValue(0)]
        public DoubleWCommaSeparator latitude;
        [DefaultValue(0)]
        public DoubleWCommaSeparator longitude;

        /// <summary>
        /// Lines sit in a &lt;body&gt; element with one &lt;item&gt; per line, and each line is
        /// deserialized as an ImportDocItem.
        /// </summary>
        [XmlArray(ElementName = "body")]
        [XmlArrayItem(ElementName = "item")]
        public List<ImportDocItem> Items
        {
            get { return _items; }
        }

        /// <summary>
        /// The employee name fields are left out of this text. Wrapper fields print through their
        /// own ToString, so deleted shows True or False, dates show "yyyy-MM-dd HH:mm:ss" and
        /// coordinates use a comma; null fields print nothing.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.Append("ImportDocument [");
            sb.Append("innercode=");
            sb.Append(innercode);
            sb.Append(",outercode=");
            sb.Append(outercode);
            sb.Append(",date=");
            sb.Append(date);
            sb.Append(",docno=");
            sb.Append(docno);
            sb.Append(",deleted=");
            sb.Append(deleted);
            sb.Append(",firmcode=");
            sb.Append(firmcode);
            sb.Append(",employeecode=");
            sb.Append(employeecode);
            sb.Append(",buypointcode=");
            sb.Append(buypointcode);
            sb.Append(",buyercode=");
            sb.Append(buyercode);
            sb.Append(",deliverydate=");
            sb.Append(deliverydate);
            sb.Append(",currencycode=");
            sb.Append(currencycode);
            sb.Append(",paytypecode=");
            sb.Append(paytypecode);
            sb.Append(",includevat=");
            sb.Append(includevat);
            sb.Append(",crdate=");
            sb.Append(crdate);
            sb.Append(",storecode=");
            sb.Append(storecode);
            sb.Append(",latitude=");
            sb.Append(latitude);
            sb.Append(",longitude=");
            sb.Append(longitude);
            sb.Append(",comment=");
            sb.Append(comment);
            sb.Append("]");
            sb.Append(" Items: [");
            // Items are joined with no separator: two lines give " Items: [Item
            // 0:ImportDocumentItem [...]Item 1:ImportDocumentItem [...]]".
            for (int i = 0; i < _items.Count; i++)
            {
                sb.Append("Item ");
                sb.Append(i);
                sb.Append(":");
                sb.Append(_items[i]);
            }
            sb.Append("]");
            return sb.ToString();
        }
    }
}
