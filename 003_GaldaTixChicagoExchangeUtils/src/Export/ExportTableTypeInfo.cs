/*
 * Maps each ExportTableType to the element name for a table, the element name for each of its
 * items, the name of the id column in query results, and the type nested inside each item, if any.
 * ExportTable builds one of these per table and reads it while loading and printing. The four
 * document types nest Body, Routes nests RouteBuypoints and SKUs nests Prices; every other type
 * has no nested table.
 */
using System;

namespace GaldaTix.ChicagoExchangeUtils.Export
{
    class ExportTableTypeInfo : IDisposable
    {
        /// <summary>
        /// All properties are set here and can't be changed afterwards.
        /// </summary>
        public ExportTableTypeInfo(ExportTableType tableType)
        {
            InitDefaults(tableType);
        }

        private void InitDefaults(ExportTableType tableType)
        {
            // Every type uses "id" as its id column, and a type has no nested table unless its
            // case below sets one.
            IdColumnName = "id";
            SubTableType = ExportTableType.None;
            switch (tableType)
            {
                // Each document item gets a Body table loaded by its own id, printed inside the
                // document element.
                case ExportTableType.Invoices:
                    Tag = "invoices";
                    ItemTag = "invoice";
                    SubTableType = ExportTableType.Body;
                    break;
                case ExportTableType.Movements:
                    Tag = "movements";
                    ItemTag = "movement";
                    SubTableType = ExportTableType.Body;
                    break;
                case ExportTableType.SkusReturns:
                    Tag = "skusreturns";
                    ItemTag = "skusreturn";
                    SubTableType = ExportTableType.Body;
                    break;
                case ExportTableType.SkusrReceipts:
                    Tag = "skusreceipts";
                    ItemTag = "skusreceipt";
                    SubTableType = ExportTableType.Body;
                    break;
                // Body rows print as <item> elements inside <body> and have no nested table, which
                // ends the recursion for documents.
                case ExportTableType.Body:
                    Tag = "body";
                    ItemTag = "item";
                    break;
                // The report variant shares its names with the plain one, so the output looks the
                // same and only the procedure flag tells them apart.
                case ExportTableType.Rests:
                case ExportTableType.RestsReport:
                    Tag = "rests";
                    ItemTag = "SKU";
                    break;
                case ExportTableType.Debts:
                case ExportTableType.DebtsReport:
                    Tag = "debts";
                    ItemTag = "debt";
                    break;
                // Route items carry a nested list whose items use the same <buypoint> name as the
                // Buypoints lookup.
                case ExportTableType.Routes:
                    Tag = "routes";
                    ItemTag = "route";
                    SubTableType = ExportTableType.RouteBuypoints;
                    break;
                case ExportTableType.RouteBuypoints:
                    Tag = "routebuypoints";
                    ItemTag = "buypoint";
                    break;
                // Each SKU item carries its own nested prices; the SKU item name is also used by
                // the rests tables.
                case ExportTableType.SKUs:
                    Tag = "SKUs";
                    ItemTag = "SKU";
                    SubTableType = ExportTableType.Prices;
                    break;
                case ExportTableType.Prices:
                    Tag = "prices";
                    ItemTag = "price";
                    break;
                // The remaining lookup types print flat, with no nested table.
                case ExportTableType.Firms:
                    Tag = "firms";
                    ItemTag = "firm";
                    break;
                case ExportTableType.Ownjuridicalpersons:
                    Tag = "ownjuridicalpersons";
                    ItemTag = "ownjuridicalperson";
                    break;
                case ExportTableType.Buyers:
                    Tag = "buyers";
                    ItemTag = "buyer";
                    break;               
                case ExportTableType.Counteragents:
                    Tag = "counteragents";
                    ItemTag = "counteragent";
                    break;
                case ExportTableType.Buypoints:
                    Tag = "buypoints";
                    ItemTag = "buypoint";
                    break;
                case ExportTableType.Units:
                    Tag = "units";
                    ItemTag = "unit";
                    break;
                case ExportTableType.Currencies:
                    Tag = "currencies";
                    ItemTag = "currency";
                    break;
                case ExportTableType.VATRates:
                    Tag = "VATRates";
                    ItemTag = "vatrate";
                    break;
                case ExportTableType.PriceTypes:
                    Tag = "pricetypes";
                    ItemTag = "pricetype";
                    break;
                case ExportTableType.PayTypes:
                    Tag = "paytypes";
                    ItemTag = "paytype";
                    break;
                case ExportTableType.Stores:
                    Tag = "stores";
                    ItemTag = "store";
                    break;
                case ExportTableType.Employees:
                    Tag = "employees";
                    ItemTag = "employee";
                    break;
                case ExportTableType.SKUGroups:
                    Tag = "SKUgroups";
                    ItemTag = "SKUgroup";
                    break;
                // Every named enum value except None has a case above, so only None or a value
                // cast from outside the enum lands here; LoadFromSQL would then send "tagUnknown"
                // to the lookup procedure.
                default:
                    Tag = "tagUnknown";
                    ItemTag = "itemTagUnknown";
                    break;
            }
        }

        /// <summary>
        /// ExportTableType.None means the items of this type have no nested table.
        /// </summary>
        public ExportTableType SubTableType { get; private set; }

        public string Tag { get; private set; }

        public string ItemTag { get; private set; }

        /// <summary>
        /// LoadFromSQL compares this name to the result column names with a case-sensitive match.
        /// </summary>
        public string IdColumnName { get; private set; }

        /// <summary>
        /// Holds no resources of its own; GC.GetTotalMemory(true) makes the runtime run a
        /// collection before it returns, and the returned byte count is discarded.
        /// </summary>
        public void Dispose()
        {
            GC.GetTotalMemory(true);
        }
    }
}
