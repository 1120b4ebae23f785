using System.Collections.Generic;
using System.Data.SqlClient;

namespace GaldaTix.ChicagoExchangeUtils.Export
{
    enum ExportTableType
    {
        None,

        Invoices, //накладные
        SkusrReceipts, //поступлени€
        Movements, //перемещени€
        SkusReturns, //возвраты поставщику
        Body, //товарооборот (документов и заказов)
        Rests, //остатки
        Debts, //долги
        RestsReport, //остатки дл€ печатного отчЄта
        DebtsReport, //долги дл€ печатного отчЄта
        Firms, //фирмы      

        Ownjuridicalpersons, //юрлица

        Buyers, // покупатели
        Counteragents, // юр. лица
        Buypoints, //торговые точки
        Units, //единици измерени€
        Currencies, //валюты
        VATRates, //ставки Ќƒ—
        PriceTypes, //типы цен
        PayTypes, //формы расчета
        Stores, //склады
        Employees, //сотрудники
        SKUGroups, //категории

        SKUs, // тов. позиции
        Prices, // цены, выгружаем вложенно в <SKUs>
        Routes, // маршруты
        RouteBuypoints, // связь  T и маршрутов
    }

    class ExportItem
    {
        public ExportItem()
        {
            Columns = new List<ExportItemColumn>();
        }

        public int TheId { get; set; }

        public List<ExportItemColumn> Columns { get; private set; }

        public ExportItemColumn GetColumn(string name)
        {
            for (int i = 0; i < Columns.Count; i++)
            {
                if (Columns[i].Tag == name)
                    return Columns[i];
            }
            return null;
        }

        public List<ExportTable> Subtables { get; private set; }

        public void AddColumn(string tag, string value)
        {
            Columns.Add(new ExportItemColumn(tag, value));
        }

        public void AddSubtable(ExportTableType tableType)
        {
            if (Subtables==null)
                Subtables = new List<ExportTable>();

            Subtables.Add(new ExportTable(tableType, parentID: TheId));
        }

        public void AddSubtable(ExportTableType tableType, SqlConnection cnn, int filterID, string documentsTable = "", int priceListId = 0)
        {
            if (Subtables == null)
                Subtables = new List<ExportTable>();
            
            Subtables.Add(new ExportTable(tableType, TheId, cnn, filterID: filterID, documentsTable: documentsTable, priceListId: priceListId));
        }
    }    
}
