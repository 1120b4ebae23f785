/*
 * One line of an imported preorder's body: product code, name and barcode, unit, quantity, price,
 * price type and VAT rate. XmlSerializer maps each public field to a child element with the same
 * name, and the decimal fields use DoubleWCommaSeparator so that text like "3,5" parses.
 */
using System.Text;
using System.Xml.Serialization;

namespace GaldaTix.ChicagoExchangeUtils.Import
{
    [XmlRoot(ElementName = "item")]
    public sealed class ImportDocItem
    {
        public int SKUcode;
        public string SKUname;
        public string barcode;
        public int unitcode;
        public DoubleWCommaSeparator quantity;
        public DoubleWCommaSeparator price;
        public int pricetypecode;
        public DoubleWCommaSeparator VATRate;

        /// <summary>
        /// Builds a one-line text form of the item; a null wrapper field such as a missing quantity
        /// adds nothing after its "=".
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.Append("ImportDocumentItem [");
            sb.Append("SKUcode=");
            sb.Append(SKUcode);
            sb.Append(",SKUname=");
            sb.Append(SKUname);
            sb.Append(",barcode=");
            sb.Append(barcode);
            sb.Append(",unitcode=");
            sb.Append(unitcode);
            sb.Append(",quantity=");
            sb.Append(quantity);
            sb.Append(",price=");
            sb.Append(price);
            sb.Append(",pricetypecode=");
            sb.Append(pricetypecode);
            sb.Append(",VATRate=");
            sb.Append(VATRate);
            sb.Append("]");
            return sb.ToString();
        }
    }
}
