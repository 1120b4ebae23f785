/*
 * Checks that preorders built from DataTable rows serialize through XmlSerializer into the
 * expected confirmation XML: the INN header, each order's SMS code, numeric status and date, and
 * its item article. Two order rows are imported; one gets items, market fields and a passed-on
 * status, and the other is marked as an incorrect document.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;
using GaldaTix.NorsaLio.Import;
using Xunit;

namespace GaldaTix.Tests
{
    public class NorsaLioTests
    {
        [Fact]
        public void PreorderStatusesGoIntoConfirmationXml()
        {
            // The column names and types follow the rows that the ElnovikPreorder constructor and
            // LoadItemsFromDataTable take in.
            var orders = new DataTable("orders");
            orders.Columns.Add("SMS_CODE", typeof(long));
            orders.Columns.Add("DOCUMENT_TYPE_NAME", typeof(string));
            orders.Columns.Add("DOCUMENT_STATUS", typeof(long));
            orders.Columns.Add("CODE_SALE_POINT", typeof(string));
            orders.Columns.Add("DOCUMENT_CODE", typeof(string));
            orders.Columns.Add("DATE_CREATE", typeof(DateTime));
            orders.Columns.Add("SHIPMENT_DATE", typeof(DateTime));
            orders.Columns.Add("GPS_POSITION", typeof(string));
            orders.Columns.Add("EMPLOYEE_ID", typeof(long));
            orders.Columns.Add("EMPL_SURNAME", typeof(string));
            orders.Columns.Add("EMPL_NAME", typeof(string));
            orders.Columns.Add("EMPL_MIDDLE_NAME", typeof(string));
            orders.Columns.Add("ORDER_DESCRIPTION", typeof(string));
            orders.Rows.Add(101L, "Заказ", 0L, "17", "З-1", new DateTime(2024, 3, 1), new DateTime(2024, 3, 4), null, 5L, "Иванов", "Иван", "Иванович", "утром");
            // The second row has a DBNull shipment date and no description, to exercise the
            // missing-value paths.
            orders.Rows.Add(102L, "Заказ", 0L, "18", "З-2", new DateTime(2024, 3, 2), DBNull.Value, null, 5L, "Иванов", "Иван", "Иванович", null);
            var items = new DataTable("items");
            items.Columns.Add("SMS_CODE", typeof(long));
            items.Columns.Add("ARTICLE", typeof(string));
            items.Columns.Add("IU_NAME", typeof(string));
            items.Columns.Add("PRICE", typeof(decimal));
            items.Columns.Add("QUANTITY", typeof(int));
            items.Columns.Add("PRICE_LIST_CODE", typeof(string));
            // The only item carries the first order's SMS_CODE and is loaded into that order
            // alone.
            items.Rows.Add(101L, "A-7", "Чай", 12.5m, 3, "1");

            var imported = new ElnovikPreorder(orders.Rows[0]);
            // A row whose DOCUMENT_STATUS is 0 yields status Новый.
            Assert.Equal(ElnovikPreorderStatus.Новый, imported.Status);
            imported.LoadItemsFromDataTable(items);
            imported.MarketID = 55;
            imported.MarketNumber = "Н-55";
            imported.Status = ElnovikPreorderStatus.ПереданоВКис;
            // The rejected order gets no items and no market fields.
            var rejected = new ElnovikPreorder(orders.Rows[1]) { Status = ElnovikPreorderStatus.НекорректныйДокумент };

            var text = new StringWriter();
            new XmlSerializer(typeof(ElnovikPreordersConfirmation)).Serialize(text,
                new ElnovikPreordersConfirmation(new List<ElnovikPreorder> { imported, rejected }, "7701000001", "S-1"));
            var xml = XElement.Parse(text.ToString());

            var body = xml.Element("msg").Element("text");
            Assert.Equal("7701000001", (string)body.Element("header").Element("INN"));
            var headers = body.Elements("Order").Select(o => o.Element("OrderHeader")).ToList();
            Assert.Equal(new[] { "101", "102" }, headers.Select(h => (string)h.Element("OrderHeaderSMSCode")));
            // Statuses serialize as numbers: ПереданоВКис as 1, НекорректныйДокумент as 3.
            Assert.Equal(new[] { "1", "3" }, headers.Select(h => (string)h.Element("OrderHeaderStatus")));
            // The first order shows its shipment date; the second, whose shipment date is DBNull,
            // falls back to its creation date.
            Assert.Equal(new[] { "2024-03-04", "2024-03-02" }, headers.Select(h => (string)h.Element("OrderHeaderDate")));
            Assert.Equal("A-7", (string)body.Element("Order").Element("OrderItem").Element("OrderItemArticle"));
        }
    }
}
