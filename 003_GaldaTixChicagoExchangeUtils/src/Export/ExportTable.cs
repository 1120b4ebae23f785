/*
 * Loads the rows of one export category from stored procedures into ExportItem objects and writes
 * them out as indented XML text. The constructors that take a connection call LoadFromSQL at once.
 * It picks a procedure and parameters by TableType, turns every result column except the id column
 * into a tag and value pair, and, when the type info names a nested type, loads one nested table
 * per item with that item's id as its parent. PrintToStreamWriter walks the same tree recursively.
 * Both loading and printing take their names from ExportTableTypeInfo, so a change there changes
 * the queries and the output.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using GaldaTix.Utils.Db;

namespace GaldaTix.ChicagoExchangeUtils.Export
{
    class ExportTable
    {
        /// <summary>
        /// Chooses both the stored procedure in LoadFromSQL and, through _fields, the tag names and
        /// the nested table type.
        /// </summary>
        public readonly ExportTableType TableType;

        /// <summary>
        /// Built once from TableType in the base constructor; supplies Tag, the item tag, the id
        /// column name and the nested type.
        /// </summary>
        readonly ExportTableTypeInfo _fields;

        /// <summary>
        /// Makes an empty table without touching the database; every other constructor chains here
        /// first, so Tag and Items exist before loading starts.
        /// </summary>
        public ExportTable(ExportTableType tableType, int parentID = 0, int priceListId = 0)
        {
            TableType = tableType;
            _fields = new ExportTableTypeInfo(tableType);
            Tag = _fields.Tag;
            ParentID = parentID;
            Items = new List<ExportItem>();
            PriceListId = priceListId;
        }

        /// <summary>
        /// Builds the table and fills it at once; parentID is passed to the Body and lookup
        /// procedures as the owning row's id.
        /// </summary>
        public ExportTable(ExportTableType tableType, int parentID, SqlConnection cnn, int filterID = 0, string documentsTable = "", int priceListId = 0)
            : this(tableType, parentID, priceListId)
        {
            LoadFromSQL(cnn, filterID: filterID, documentsTable: documentsTable);
        }

        /// <summary>
        /// Top-level form: the parent id is always 0.
        /// </summary>
        public ExportTable(ExportTableType tableType,  SqlConnection cnn, int filterID = 0, string documentsTable = "", int priceListId = 0)
            : this(tableType, 0, cnn, filterID: filterID, documentsTable: documentsTable, priceListId: priceListId)
        {

        }

        /// <summary>
        /// Id of the item this table is nested under, or 0 for a top-level table.
        /// </summary>
        int ParentID { get; set; }

        public string Tag { get; private set; }

        public List<ExportItem> Items { get; private set; }

        /// <summary>
        /// Sent only to the Body procedure, and handed down unchanged to every nested table created
        /// during loading.
        /// </summary>
        public int PriceListId { get; set; }

        public void AddItem()
        {
            Items.Add(new ExportItem());
        }

        /// <summary>
        /// Appends rows to Items without clearing them first, so a second call on the same table
        /// adds the rows again.
        /// </summary>
        public void LoadFromSQL(SqlConnection cnn, int filterID = 0, string documentsTable = "")
        {
            string storedProcName;
            SqlParameter[] parms;
           
            // The four document types share one procedure and are told apart by Tag, e.g.
            // Movements sends "movements" as the operation type.
            switch (TableType)
            {
                case ExportTableType.Invoices:
                case ExportTableType.SkusrReceipts:
                case ExportTableType.Movements:
                case ExportTableType.SkusReturns:
                    storedProcName = "RS_Chicago_Выгрузка_Документов";
                    parms = new[]
                                {
                                    new SqlParameter("@Тип_операции", Tag),
                                    new SqlParameter("@Таблица_документы", documentsTable),
                                };
                    break;
                // Body rows are fetched per owning document, whose id arrives as ParentID.
                case ExportTableType.Body:
                    storedProcName = "RS_Chicago_Выгрузка_Товарооборота";
                    parms = new[]
                                {
                                    new SqlParameter("@Код_документа", ParentID),
                                    new SqlParameter("@Код_фильтра", filterID),
                                    new SqlParameter("@Код_прайса", PriceListId),
                                };
                    break;
                // Both variants use one procedure with the current local time and a fixed period
                // of 1; only the print flag differs, true just for RestsReport.
                case ExportTableType.Rests:
                case ExportTableType.RestsReport:
                    storedProcName = "RS_Chicago_Выгрузка_Остатков";
                    parms = new[]
                                {
                                    new SqlParameter("@Код_фильтра", filterID),
                                    new SqlParameter("@Дата", DateTime.Now),
                                    new SqlParameter("@Период_дней", 1),
                                    new SqlParameter("@Для_печатного_отчета", TableType == ExportTableType.RestsReport),
                                };
                    break;
                // As with rests, the print flag is true just for DebtsReport, and the date is the
                // current local time.
                case ExportTableType.Debts:
                case ExportTableType.DebtsReport:
                    storedProcName = "RS_Chicago_Выгрузка_Задолженностей";
                        parms = new[]
                                {
                                    new SqlParameter("@Код_фильтра", filterID),
                                    new SqlParameter("@Дата", DateTime.Now),
                                    new SqlParameter("@Для_печатного_отчета", TableType == ExportTableType.DebtsReport),
                                };
                        break;
                // Every other type, nested Prices and RouteBuypoints included, goes to the lookup
                // procedure keyed by Tag; ParentID lets a nested call return only the rows of its
                // owner.
                default:
                    storedProcName = "RS_Chicago_Выгрузка_Справочника";
                    parms = new[]
                                {
                                    new SqlParameter("@Справочник", Tag),
                                    new SqlParameter("@Код_фильтра", filterID),
                                    new SqlParameter("@Таблица_документы", documentsTable),
                                    new SqlParameter("@Код_предка", ParentID)
                                };
                    break;
            }

            // Runs the chosen stored procedure and builds one ExportItem per result row.
            using (SqlDataReader reader = cnn.ExecuteReader(CommandType.StoredProcedure, storedProcName, parms))
            {
                while (reader.Read())
                {
                    var item = new ExportItem();
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        // Only the column whose name matches IdColumnName exactly becomes TheId
                        // and is never printed; it is read with GetInt32, so it must be a non-null
                        // int. A null in any other column becomes a null value, which prints as an
                        // empty element.
                        if (reader.GetName(i) == _fields.IdColumnName)
                            item.TheId = reader.GetInt32(i);
                        else 
                            item.AddColumn(reader.GetName(i), reader.IsDBNull(i) ? null : ExportUtils.ExtractString(reader, i));
                    }
                    Items.Add(item);
                }
                reader.Close();
            }
            // Types with no nested type stop here.
            if (_fields.SubTableType == ExportTableType.None) return;
            // One more stored procedure call per item: 100 invoices cause 100 Body calls, each
            // with the same filterID, documentsTable and PriceListId.
            for (int i = 0; i < Items.Count; i++)
            {
                Items[i].AddSubtable(_fields.SubTableType, cnn, filterID: filterID, documentsTable: documentsTable, priceListId: PriceListId);
            }
        }

        /// <summary>
        /// Writes nothing for an empty table, so empty categories and empty nested tables leave no
        /// tags at all; space is the indentation in front of the table's own tag.
        /// </summary>
        public void PrintToStreamWriter(StreamWriter sw, string space)
        {
            if (Items.Count <= 0) return;
            sw.WriteLine("{0}<{1}>", space, Tag);
            for (int i = 0; i < Items.Count; i++)
            {
                ExportItem item = Items[i];
                sw.WriteLine("{0}    <{1}>", space, _fields.ItemTag);
                for (int j = 0; j < item.Columns.Count; j++)
                {
                    // A null value becomes a self-closing element; any other value is written as
                    // it is, so escaping must already have been done by ExtractString.
                    if (item.Columns[j].Value == null)
                        sw.Write("{0}        <{1} />", space, item.Columns[j].Tag);
                    else
                        sw.Write("{0}        <{1}>{2}</{1}>", space, item.Columns[j].Tag, item.Columns[j].Value);
                    // Column lines always end in "\n", while the tag lines written with WriteLine
                    // end in the writer's NewLine.
                    sw.Write("\n");
                }

                if (_fields.SubTableType != ExportTableType.None)
                {
                    // Nested tables get eight more spaces: with space "" the table tag sits at
                    // column 0, items at 4 and fields at 8, so a nested table starts at 8, its
                    // items at 12 and its fields at 16.
                    for (int j = 0; j < item.Subtables.Count; j++)
                    {
                        item.Subtables[j].PrintToStreamWriter(sw, "        " + space);
                    }
                }
                sw.WriteLine("{0}    </{1}>", space, _fields.ItemTag);
            }
            sw.WriteLine("{0}</{1}>", space, Tag);
        }
    }
}
