/*
 * Builds an ExportTable of routes by hand from a flat DataTable, one row per route point, grouped
 * by route id. It then prints the table and parses the text back as XML to check the nesting, the
 * escaping of "&", and an empty name.
 */
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using GaldaTix.ChicagoExchangeUtils.Export;
using Xunit;

namespace GaldaTix.Tests
{
    public class ChicagoExchangeUtilsTests
    {
        [Fact]
        public void RoutesTableIsWrittenAsNestedXml()
        {
            var rows = new DataTable();
            rows.Columns.Add("id", typeof(int));
            rows.Columns.Add("name", typeof(string));
            rows.Columns.Add("buypoint", typeof(int));
            // Two rows with the same id form one route with two points; the "&" must reach the XML
            // escaped or XElement.Parse throws.
            rows.Rows.Add(1, "Север & центр", 10);
            rows.Rows.Add(1, "Север & центр", 11);
            rows.Rows.Add(2, null, 12);

            // Строки заполняются так же, как ExportTable.LoadFromSQL заполняет их из процедуры.
            var routes = new ExportTable(ExportTableType.Routes);
            // GroupBy keeps the order in which ids first appear, so route 1 comes before route 2.
            foreach (var group in rows.Rows.Cast<DataRow>().GroupBy(r => (int)r["id"]))
            {
                routes.AddItem();
                var route = routes.Items.Last();
                route.TheId = group.Key;
                // A null added to a row is stored as DBNull, and "as string" turns it back into
                // null.
                var name = group.First()["name"] as string;
                route.AddColumn("name", name == null ? null : ExportUtils.FormatForXML(name));
                route.AddSubtable(ExportTableType.RouteBuypoints);
                var buypoints = route.Subtables[0];
                foreach (var row in group)
                {
                    buypoints.AddItem();
                    buypoints.Items.Last().AddColumn("code", row["buypoint"].ToString());
                }
            }

            var text = new MemoryStream();
            // Disposing the writer flushes its buffer; MemoryStream.ToArray still works on the
            // closed stream.
            using (var writer = new StreamWriter(text, Encoding.UTF8))
            {
                routes.PrintToStreamWriter(writer, "    ");
            }
            // StreamWriter with Encoding.UTF8 writes a byte order mark, which decodes to a leading
            // U+FEFF that XElement.Parse would reject.
            var xml = XElement.Parse(Encoding.UTF8.GetString(text.ToArray()).TrimStart('\uFEFF'));

            Assert.Equal("routes", xml.Name.LocalName);
            var items = xml.Elements("route").ToList();
            Assert.Equal(2, items.Count);
            Assert.Equal("Север & центр", (string)items[0].Element("name"));
            Assert.Equal(new[] { "10", "11" }, items[0].Element("routebuypoints").Elements("buypoint").Select(b => (string)b.Element("code")));
            // A null name is written as an empty element, not left out.
            Assert.True(items[1].Element("name").IsEmpty);
            Assert.Equal("12", (string)items[1].Element("routebuypoints").Element("buypoint").Element("code"));
        }
    }
}
