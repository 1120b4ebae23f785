/*
 * Holds one exported field as a tag and text value pair, fixed once the constructor sets them.
 */
namespace GaldaTix.ChicagoExchangeUtils.Export
{
    class ExportItemColumn
    {
        public ExportItemColumn(string tag, string value)
        {
            Tag = tag;
            Value = value;
        }

        public string Tag { get; private set; }

        public string Value { get; private set; }
    }
}
