/*
 * Two parts cooperate here. The import side turns database rows into preorder objects, which
 * XmlSerializer then writes as an Order document, or as a MsgIn confirmation envelope that wraps
 * several orders. Its header properties are computed on every read. The export side builds an
 * ExportTable for a table type. ExportTableTypeInfo picks the stored procedure and parameters for
 * that type, and the rows it returns become ExportItems. Child tables are loaded for each item,
 * and PrintToStreamWriter writes the tree as hand-built XML. ExportUtils turns each column value
 * into escaped text while reading, so printing writes values unchanged.
 */
namespace GaldaTix.NorsaLio.Import
{
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Xml.Serialization;
	using GaldaTix.Utils.Data;

	[XmlRoot(ElementName = "Order")]
	public class ElnovikPreorder
	{
		/// <summary>
		/// Built fresh on each get from the loaded fields. The empty setter keeps it a read/write
		/// property, which XmlSerializer needs before it will emit it; any value given on
		/// deserialization is dropped. Status ПереданоВКис maps to 1 and every other status to 3.
		/// The date is ShipmentDate when present, else CreateDate, formatted yyyy-MM-dd.
		/// OrderHeaderStockCodeTo is fixed at 1.
		/// </summary>
		[XmlElement(ElementName = "OrderHeader")]
		public ElnovikOrderHeader OrderHeader { get { return new ElnovikOrderHeader { OrderHeaderCode = MarketID, OrderHeaderSMSCode = ElnovikId, OrderHeaderStatus = Status == ElnovikPreorderStatus.ПереданоВКис ? 1 : 3, OrderHeaderNumber = MarketNumber, OrderHeaderStockCodeTo = 1, OrderHeaderDescription = Comment, OrderHeaderCodeSalePoint = SalePointId, OrderHeaderDate = (ShipmentDate ?? CreateDate).ToString("yyyy-MM-dd") }; } set { } }

		/// <summary>
		/// Set only by LoadFromDataRow; like every XmlIgnore member here, it reaches the XML only
		/// through OrderHeader.
		/// </summary>
		[XmlIgnore]
		public long ElnovikId { get; private set; }

		[XmlIgnore]
		public string DocType { get; set; }

		[XmlIgnore]
		public long StatusId { get; set; }

		[XmlIgnore]
		public string SalePointId { get; set; }

		[XmlIgnore]
		public string DocCode { get; set; }

		[XmlIgnore]
		public DateTime CreateDate { get; set; }

		[XmlIgnore]
		public DateTime? ShipmentDate { get; set; }

		[XmlIgnore]
		public object GpsPosition { get; set; }

		[XmlIgnore]
		public long EmployeeId { get; set; }

		[XmlIgnore]
		public string EmployeeLastName { get; set; }

		[XmlIgnore]
		public string EmployeeFirstName { get; set; }

		[XmlIgnore]
		public string EmployeeMiddleName { get; set; }

		[XmlIgnore]
		public string Comment { get; set; }

		[XmlIgnore]
		public long MarketID { get; set; }

		[XmlIgnore]
		public string MarketGuid { get; set; }

		[XmlIgnore]
		public string MarketNumber { get; set; }

		[XmlIgnore]
		public ElnovikPreorderStatus Status { get; set; }

		[XmlIgnore]
		public string DownloadError { get; set; }

		/// <summary>
		/// Because XmlElement is put on a list, each item becomes its own OrderItem element
		/// directly under Order, with no wrapping element.
		/// </summary>
		[XmlElement(ElementName = "OrderItem")]
		public List<ElnovikPreorderItem> Items { get; set; }

		private const int StockCode = 1;

		/// <summary>
		/// Chains to the parameterless constructor first, so Items exists before any loading.
		/// </summary>
		public ElnovikPreorder(DataRow dataRow)
			: this()
		{
			LoadFromDataRow(dataRow);
		}

		public ElnovikPreorder()
		{
			Items = new List<ElnovikPreorderItem>();
		}

		/// <summary>
		/// fieldName is updated before each read, so a failure message names the column being read.
		/// Each cast from object unboxes, so the value must already be exactly that type: a boxed
		/// int in SMS_CODE fails the long cast and raises InvalidCastException naming SMS_CODE.
		/// Cast errors are rewrapped with the same exception type; any other error becomes a plain
		/// Exception.
		/// </summary>
		public void LoadFromDataRow(DataRow row)
		{
			string fieldName = "";
			try
			{
				fieldName = "SMS_CODE";
				ElnovikId = (long)row.Field(fieldName);

				fieldName = "DOCUMENT_TYPE_NAME";
				DocType = (string)row.Field(fieldName);

				fieldName = "DOCUMENT_STATUS";
				StatusId = (long)row.Field(fieldName);

				fieldName = "CODE_SALE_POINT";
				SalePointId = (string)row.Field(fieldName);

				fieldName = "DOCUMENT_CODE";
				DocCode = (string)row.Field(fieldName);

				fieldName = "DATE_CREATE";
				CreateDate = (DateTime)row.Field(fieldName);

				fieldName = "SHIPMENT_DATE";
				// The nullable cast accepts a null value; the non-nullable casts above would throw
				// on null and end up in the general catch.
				ShipmentDate = (DateTime?)row.Field(fieldName);

				fieldName = "GPS_POSITION";
				GpsPosition = row.Field(fieldName);

				fieldName = "EMPLOYEE_ID";
				EmployeeId = (long)row.Field(fieldName);

				fieldName = "EMPL_SURNAME";
				EmployeeLastName = (string)row.Field(fieldName);

				fieldName = "EMPL_NAME";
				EmployeeFirstName = (string)row.Field(fieldName);

				fieldName = "EMPL_MIDDLE_NAME";
				EmployeeMiddleName = (string)row.Field(fieldName);

				fieldName = "ORDER_DESCRIPTION";
				Comment = (string)row.Field(fieldName);
			}
			catch (InvalidCastException ex)
			{
				throw new InvalidCastException(string.Format("Ошибка преобразования типа для поля '{0}'", fieldName), ex);
			}
			catch (Exception ex)
			{
				throw new Exception(string.Format("Ошибка при загрузке поля '{0}'", fieldName), ex);
			}
		}

		/// <summary>
		/// A null table adds nothing. Rows are appended to the existing Items, so loading the same
		/// table twice duplicates every item.
		/// </summary>
		public void LoadItemsFromDataTable(DataTable dataTable)
		{
			if (dataTable == null) return;

			foreach (DataRow row in dataTable.Rows)
				Items.Add(new ElnovikPreorderItem(row));
		}

		/// <summary>
		/// Falls back to the default type name only when there is neither a DocCode nor an id.
		/// Otherwise it shows DocCode, or the id when DocCode is null, plus the creation time.
		/// </summary>
		public override string ToString()
		{
			return string.IsNullOrEmpty(DocCode) && ElnovikId == 0 ? base.ToString() : string.Format("ELNOVIK Preorder {0} [{1}]", DocCode ?? ElnovikId.ToString(), CreateDate);
		}
	}

	public class ElnovikOrderHeader
	{
		public long OrderHeaderCode { get; set; }
		public long OrderHeaderSMSCode { get; set; }
		public int OrderHeaderStatus { get; set; }
		public string OrderHeaderNumber { get; set; }
		public int OrderHeaderStockCodeTo { get; set; }
		public string OrderHeaderDescription { get; set; }
		public string OrderHeaderCodeSalePoint { get; set; }
		public string OrderHeaderDate { get; set; }
	}

	/// <summary>
	/// Only Article, Quantity and Price are serialized. The Order values 0 to 2 fix that element
	/// order whatever the property order is.
	/// </summary>
	public class ElnovikPreorderItem
	{
		[XmlIgnore]
		public long ElnovikId { get; set; }

		[XmlElement(ElementName = "OrderItemArticle", Order = 0)]
		public string Article { get; set; }

		[XmlIgnore]
		public string Name { get; set; }

		[XmlElement(ElementName = "OrderItemQuantity", Order = 1)]
		public int Quantity { get; set; }

		[XmlElement(ElementName = "OrderItemPrice", Order = 2)]
		public decimal Price { get; set; }

		[XmlIgnore]
		public string PriceListID { get; set; }

		public ElnovikPreorderItem(DataRow dataRow)
		{
			LoadFromDataRow(dataRow);
		}

		public ElnovikPreorderItem()
		{
		}

		/// <summary>
		/// Same pattern as the preorder loader. QUANTITY must unbox as int and PRICE as decimal, so
		/// a long quantity or a double price column fails with the column named.
		/// </summary>
		public void LoadFromDataRow(DataRow row)
		{
			string fieldName = "";
			try
			{
				fieldName = "SMS_CODE";
				ElnovikId = (long)row.Field(fieldName);

				fieldName = "ARTICLE";
				Article = (string)row.Field(fieldName);

				fieldName = "IU_NAME";
				Name = (string)row.Field(fieldName);

				fieldName = "PRICE";
				Price = (decimal)row.Field(fieldName);

				fieldName = "QUANTITY";
				Quantity = (int)row.Field(fieldName);

				fieldName = "PRICE_LIST_CODE";
				PriceListID = (string)row.Field(fieldName);
			}
			catch (InvalidCastException ex)
			{
				throw new InvalidCastException(string.Format("Ошибка преобразования типа для поля '{0}'", fieldName), ex);
			}
			catch (Exception ex)
			{
				throw new Exception(string.Format("Ошибка при загрузке поля '{0}'", fieldName), ex);
			}
		}
	}

	/// <summary>
	/// The root MsgIn element. Both arrays are rebuilt on every read and their setters ignore
	/// input, so only the constructor arguments affect the output.
	/// </summary>
	[XmlRoot(ElementName = "MsgIn")]
	public class ElnovikPreordersConfirmation
	{
		/// <summary>
		/// The public parameterless constructor lets XmlSerializer create the type. The body it
		/// builds has an empty order list and null INN and sender.
		/// </summary>
		public ElnovikPreordersConfirmation()
		{
			_body = new ElnovikPreordersConfirmationBody();
		}

		public ElnovikPreordersConfirmation(List<ElnovikPreorder> preorders, string inn, string senderId)
		{
			_body = new ElnovikPreordersConfirmationBody(preorders, inn, senderId);
		}

		/// <summary>
		/// XmlSerializer chooses each element name from the runtime type of the array entry. The
		/// int 1 becomes msgcount and the string "3.0" becomes version, giving msgHeader with those
		/// two children in that order.
		/// </summary>
		[XmlArray(ElementName = "msgHeader", Order = 0)]
		[XmlArrayItem(typeof(int), ElementName = "msgcount")]
		[XmlArrayItem(typeof(string), ElementName = "version")]
		public object[] MsgHeader
		{
			get
			{
				var res = new object[2];
				res[0] = 1;
				res[1] = "3.0";
				return res;
			}
			set
			{
			}
		}

		/// <summary>
		/// Same type-driven naming: the string "new" becomes the type element and the body object
		/// becomes the text element.
		/// </summary>
		[XmlArray(ElementName = "msg", Order = 1)]
		[XmlArrayItem(typeof(string), ElementName = "type")]
		[XmlArrayItem(typeof(ElnovikPreordersConfirmationBody), ElementName = "text")]
		public object[] MsgText
		{
			get { return new object[] { "new", _body }; }
			set { }
		}

		private ElnovikPreordersConfirmationBody _body;
	}

	public class ElnovikPreordersConfirmationBody
	{
		public ElnovikPreordersConfirmationBody()
		{
			Preorders = new List<ElnovikPreorder>();
		}

		/// <summary>
		/// Keeps a reference to the caller's list, so changes made to that list before
		/// serialization still show in the output.
		/// </summary>
		public ElnovikPreordersConfirmationBody(List<ElnovikPreorder> preorders, string inn, string senderId)
		{
			Preorders = preorders;
			_inn = inn;
			_senderId = senderId;
		}

		/// <summary>
		/// A new header is built on each read. With the parameterless constructor both strings are
		/// null, and XmlSerializer omits null string elements, so the header is then empty.
		/// </summary>
		[XmlElement(ElementName = "header", Order = 0)]
		public ElnovikPreordersConfirmationBodyHeader BodyHeader { get { return new ElnovikPreordersConfirmationBodyHeader { INN = _inn, SenderId = _senderId }; } set { } }

		/// <summary>
		/// A public field serialized after the header as repeated Order elements, each using
		/// ElnovikPreorder's mapping.
		/// </summary>
		[XmlElement(ElementName = "Order", Order = 1)]
		public List<ElnovikPreorder> Preorders;

		private readonly string _inn;
		private readonly string _senderId;
	}

	public class ElnovikPreordersConfirmationBodyHeader
	{
		[XmlElement(Order = 0)]
		public string INN { get; set; }

		[XmlElement(Order = 1)]
		public string SenderId { get; set; }
	}
}

namespace GaldaTix.NorsaLio.Export
{
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Data.SqlClient;
	using System.IO;
	using GaldaTix.Utils;
	using GaldaTix.Utils.Db;

	/// <summary>
	/// One exported row: TheId takes the procedure's id column and every other column becomes a
	/// tag/value pair in reader order. Subtables stays null until a subtable is added.
	/// </summary>
	internal class ExportItem
	{
		public ExportItem()
		{
			Columns = new List<ExportItemColumn>();
		}

		public int TheId { get; set; }
		public List<ExportItemColumn> Columns { get; private set; }

		/// <summary>
		/// Linear search with ordinal, case-sensitive comparison; returns the first match, or null
		/// when no tag matches.
		/// </summary>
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
			if (Subtables == null)
				Subtables = new List<ExportTable>();

			Subtables.Add(new ExportTable(tableType, TheId));
		}

		/// <summary>
		/// Passes this item's TheId as the parent, so the child procedure returns only rows that
		/// belong to this item.
		/// </summary>
		public void AddSubtable(ExportTableType tableType, SqlConnection cnn, int filterID, int contractId,
								string documentsTable = "")
		{
			if (Subtables == null)
				Subtables = new List<ExportTable>();

			Subtables.Add(new ExportTable(tableType, TheId, cnn, filterID, contractId, documentsTable));
		}
	}

	internal class ExportItemColumn
	{
		public ExportItemColumn(string tag, string value)
		{
			Tag = tag;
			Value = value;
		}

		public string Tag { get; private set; }
		public string Value { get; private set; }
	}

	/// <summary>
	/// A list of items for one table type, together with the type's tags and procedure settings
	/// taken from ExportTableTypeInfo.
	/// </summary>
	internal class ExportTable
	{
		public readonly ExportTableType TableType;
		private readonly ExportTableTypeInfo _info;

		public ExportTable(ExportTableType tableType, int parentID = 0)
		{
			TableType = tableType;
			_info = new ExportTableTypeInfo(tableType);
			ParentID = parentID;
			Items = new List<ExportItem>();
		}

		/// <summary>
		/// Loads from the database at once, so the connection must already be open when the
		/// constructor runs.
		/// </summary>
		public ExportTable(ExportTableType tableType, int parentID, SqlConnection cnn, int filterID = 0, int contractId = 0, string documentsTable = "")
			: this(tableType, parentID)
		{
			LoadFromSQL(cnn, filterID, contractId, documentsTable);
		}

		public ExportTable(ExportTableType tableType, SqlConnection cnn, int filterID = 0, int contractId = 0, string documentsTable = "")
			: this(tableType, 0, cnn, filterID, contractId, documentsTable)
		{
		}

		private int ParentID { get; set; }
		private ExportItemType ItemType { get { return _info.ItemType; } }
		private string ItemTag { get { return _info.ItemTag; } }
		private string HeaderTag { get { return _info.HeaderTag; } }
		private string IdColumnName { get { return _info.IdColumnName; } }
		private ExportTableType SubTableType { get { return _info.SubTableType; } }

		public List<ExportItem> Items { get; private set; }

		public void AddItem()
		{
			Items.Add(new ExportItem());
		}

		/// <summary>
		/// Period is always passed as 0 and INN as an empty string from here. The id column must be
		/// an int, since it is read with GetInt32. Database nulls are stored as null and later
		/// printed as empty elements.
		/// </summary>
		public void LoadFromSQL(SqlConnection cnn, int filterID = 0, int contractId = 0, string documentsTable = "")
		{
			_info.InitProcNameAndParameters(filterID, contractId, 0, "", documentsTable, ParentID);

			string procName = _info.ProcedureName;
			SqlParameter[] procParams = _info.ProcedureParameters;

			using (SqlDataReader reader = cnn.ExecuteReader(CommandType.StoredProcedure, procName, procParams))
			{
				while (reader.Read())
				{
					var item = new ExportItem();
					for (int i = 0; i < reader.FieldCount; i++)
					{
						if (reader.GetName(i) == IdColumnName)
							item.TheId = reader.GetInt32(i);
						else
							item.AddColumn(reader.GetName(i), reader.IsDBNull(i) ? null : ExportUtils.ExtractString(reader, i));
					}
					Items.Add(item);
				}
				reader.Close();
			}
			// выходные параметры заполняются после закрытия читателя
			if ((int)(_info.ProcedureReturnParameter.Value ?? 0) < 0 && !string.IsNullOrEmpty(_info.ProcedureMessageParameter.Value as string))
				throw new InvalidOperationException((string)_info.ProcedureMessageParameter.Value);

			// Child tables are loaded only after the reader above is closed. A SqlConnection
			// normally allows one open reader at a time, and each nested load opens another reader
			// on the same cnn. For Прайсы, each price list item loads its Цены rows with that
			// price list's id as parent.
			if (SubTableType != ExportTableType.None)
				for (int i = 0; i < Items.Count; i++)
				{
					Items[i].AddSubtable(SubTableType, cnn, filterID, contractId, documentsTable);
				}
		}

		/// <summary>
		/// Prints nothing for an empty table, so an empty table adds no tags at all.
		/// </summary>
		public void PrintToStreamWriter(StreamWriter sw, string space)
		{
			if (Items.Count <= 0)
				return;

			for (int i = 0; i < Items.Count; i++)
			{
				PrintItemToStreamWriter(i, sw, space);
			}
		}

		/// <summary>
		/// ItemTag is null for Прайсы, so a price list prints only its header block with no
		/// wrapping element. Headers are indented two spaces past space, columns four, and
		/// subtables receive four extra spaces. Values are written as stored; escaping already
		/// happened in ExtractString.
		/// </summary>
		public void PrintItemToStreamWriter(int index, StreamWriter sw, string space)
		{
			ExportItem item = Items[index];
			if (ItemTag != null)
				sw.WriteLine(@"{0}<{1}>", space, ItemTag);

			if (HeaderTag != null)
				sw.WriteLine(@"{0}  <{1}>", space, HeaderTag);

			for (int j = 0; j < item.Columns.Count; j++)
			{
				if (item.Columns[j].Value == null)
					sw.Write(@"{0}    <{1}/>", space, item.Columns[j].Tag);
				else
					sw.Write(@"{0}    <{1}>{2}</{1}>", space, item.Columns[j].Tag, item.Columns[j].Value);
				sw.Write("\n");
			}
			if (HeaderTag != null)
				sw.WriteLine(@"{0}  </{1}>", space, HeaderTag);

			if (SubTableType != ExportTableType.None)
			{
				// Depends on Subtables having been filled by LoadFromSQL for every item whenever
				// the type has a child table.
				for (int j = 0; j < item.Subtables.Count; j++)
				{
					item.Subtables[j].PrintToStreamWriter(sw, @"    " + space);
				}
			}

			if (ItemTag != null)
				sw.WriteLine(@"{0}</{1}>", space, ItemTag);
		}
	}

	/// <summary>
	/// Maps a table type to its XML tags, its item kind and its child type at construction. The
	/// procedure name and parameters exist only after InitProcNameAndParameters runs, and each
	/// procedure getter throws until then.
	/// </summary>
	internal class ExportTableTypeInfo : IDisposable
	{
		private readonly ExportTableType _tableType;
		private bool _isProcedureInfoInitialized;
		private string _procedureName;
		private SqlParameter _procedureReturnParameter;
		private SqlParameter _procedureMessageParameter;
		private SqlParameter[] _procedureParameters;

		public ExportTableTypeInfo(ExportTableType tableType)
		{
			_tableType = tableType;
			InitDefaults();
		}

		public ExportItemType ItemType { get; private set; }
		public string ItemTag { get; private set; }
		public string HeaderTag { get; private set; }
		public string IdColumnName { get; private set; }

		public string ProcedureName
		{
			get
			{
				if (!_isProcedureInfoInitialized)
					throw new InvalidOperationException("Имя и параметры процедуры еще не были проинициализированы.");

				return _procedureName;
			}
		}

		public SqlParameter[] ProcedureParameters
		{
			get
			{
				if (!_isProcedureInfoInitialized)
					throw new InvalidOperationException("Имя и параметры процедуры еще не были проинициализированы.");

				return _procedureParameters;
			}
		}

		public SqlParameter ProcedureReturnParameter
		{
			get
			{
				if (!_isProcedureInfoInitialized)
					throw new InvalidOperationException("Имя и параметры процедуры еще не были проинициализированы.");

				return _procedureReturnParameter;
			}
		}

		public SqlParameter ProcedureMessageParameter
		{
			get
			{
				if (!_isProcedureInfoInitialized)
					throw new InvalidOperationException("Имя и параметры процедуры еще не были проинициализированы.");

				return _procedureMessageParameter;
			}
		}

		public ExportTableType SubTableType { get; private set; }

		/// <summary>
		/// Types not listed in the switch use their enum name as ItemTag and keep the default
		/// ItemType.
		/// </summary>
		private void InitDefaults()
		{
			IdColumnName = "id";
			SubTableType = ExportTableType.None;
			ItemTag = null;
			HeaderTag = null;

			switch (_tableType)
			{
				case ExportTableType.Плательщики:
					ItemType = ExportItemType.Справочники;
					ItemTag = "JurPerson";
					break;
				case ExportTableType.ТорговыеТочки:
					ItemType = ExportItemType.Справочники;
					ItemTag = "SalesPoint";
					break;
				case ExportTableType.Склады:
					ItemType = ExportItemType.Справочники;
					ItemTag = "Stock";
					break;
				case ExportTableType.Прайсы:
					ItemType = ExportItemType.Справочники;
					HeaderTag = "PriceList";
					SubTableType = ExportTableType.Цены;
					break;
				case ExportTableType.Цены:
					ItemType = ExportItemType.Справочники;
					ItemTag = "PriceListRow";
					break;
				case ExportTableType.Остатки:
					ItemType = ExportItemType.Остатки;
					ItemTag = "tmStockIn";
					break;
				case ExportTableType.Долги:
					ItemType = ExportItemType.Долги;
					ItemTag = "tmDebtIn";
					break;
				case ExportTableType.Платежи:
					ItemType = ExportItemType.Платежи;
					ItemTag = "tmPayIn";
					break;
				case ExportTableType.ПодтверждениеЗаказа:
					ItemType = ExportItemType.Документы;
					ItemTag = "Order";
					HeaderTag = "OrderHeader";
					SubTableType = ExportTableType.ТоварооборотПодтверждениеЗаказа;
					break;
				case ExportTableType.ТоварооборотПодтверждениеЗаказа:
					ItemType = ExportItemType.Товарооборот;
					ItemTag = "OrderItem";
					break;
				case ExportTableType.Отгрузка:
					ItemType = ExportItemType.Документы;
					ItemTag = "Shipping";
					HeaderTag = "ShippingHeader";
					SubTableType = ExportTableType.ТоварооборотОтгрузка;
					break;
				case ExportTableType.ТоварооборотОтгрузка:
					ItemType = ExportItemType.Товарооборот;
					ItemTag = "ShippingItem";
					break;
				default:
					ItemTag = _tableType.ToString();
					break;
			}
		}

		/// <summary>
		/// New return and message parameters are created on every call, so the values read after
		/// execution belong to this call only. The message parameter is InputOutput VarChar(300).
		/// Each item kind names its own procedure with its own parameter list; only Остатки sends
		/// INN and only Документы omits the filter.
		/// </summary>
		public void InitProcNameAndParameters(int filterID, int contractID, int period = 1, string inn = "", string documentsTable = "", int parentID = 0)
		{
			_procedureReturnParameter = new SqlParameter("@RETURN_VALUE", SqlDbType.Int){
																						  Direction = ParameterDirection.ReturnValue
																					  };

			_procedureMessageParameter = new SqlParameter("@Сообщение", SqlDbType.VarChar, 300){
																									   Direction = ParameterDirection.InputOutput
																								   };
			switch (ItemType)
			{
				case ExportItemType.Документы:
					_procedureName = "RS_ELNOVIK_Выгрузка_Документов";
					_procedureParameters = new[]
						{
							_procedureReturnParameter, 
							new SqlParameter("@Тип_операции", _tableType.ToString()), 
							new SqlParameter("@Таблица_документы", documentsTable), 
							_procedureMessageParameter
						};
					break;

				case ExportItemType.Товарооборот:
					_procedureName = "RS_ELNOVIK_Выгрузка_Товарооборота";
					_procedureParameters = new[]
						{
							_procedureReturnParameter,
							new SqlParameter("@Код_документа", parentID),
							new SqlParameter("@Код_фильтра", filterID),
							new SqlParameter("@Код_договора", contractID),
							new SqlParameter("@Тип_операции", _tableType.ToString()),
							_procedureMessageParameter
						};
					break;

				case ExportItemType.Остатки:
					_procedureName = "RS_Elnovik_Выгрузка_Остатков";
					_procedureParameters = new[]
						{
							_procedureReturnParameter, 
							new SqlParameter("@Код_фильтра", filterID), 
							new SqlParameter("@Дата", DateTime.Now), 
							new SqlParameter("@Период_дней", period), 
							new SqlParameter("@Код_договора", contractID), 
							_procedureMessageParameter,
							new SqlParameter("@INN", inn)
						};
					break;

				case ExportItemType.Долги:
					_procedureName = "RS_ELNOVIK_Выгрузка_Задолженностей";
					_procedureParameters = new[]
						{
							_procedureReturnParameter, 
							new SqlParameter("@Код_фильтра", filterID), 
							new SqlParameter("@Дата", DateTime.Now), 
							_procedureMessageParameter
						};
					break;

				case ExportItemType.Платежи:
					_procedureName = "RS_ELNOVIK_Выгрузка_Платежей";
					_procedureParameters = new[]
						{
							_procedureReturnParameter, 
							new SqlParameter("@Код_фильтра", filterID), 
							new SqlParameter("@Дата", DateTime.Now), 
							new SqlParameter("@Период_дней", period), 
							_procedureMessageParameter
						};
					break;

				case ExportItemType.Справочники:
					_procedureName = "RS_Elnovik_Выгрузка_Справочника";
					_procedureParameters = new[]
						{
							_procedureReturnParameter, 
							new SqlParameter("@Справочник", _tableType.ToString()), 
							new SqlParameter("@Код_фильтра", filterID), 
							new SqlParameter("@Таблица_документы", documentsTable), 
							new SqlParameter("@Код_договора", contractID),
							new SqlParameter("@Код_предка", parentID),
							_procedureMessageParameter
						};
					break;

				default:
					throw new InvalidOperationException(string.Format("Неизвестный тип элемента таблицы : {0}", ItemType));
			}

			_isProcedureInfoInitialized = true;
		}

		/// <summary>
		/// Only forces a full garbage collection through GC.GetTotalMemory(true); the class holds
		/// no resources of its own to release.
		/// </summary>
		public void Dispose()
		{
			GC.GetTotalMemory(true); //Провести сборку мусора
		}
	}

	public static class ExportUtils
	{
		public const string DateFormat = @"yyyy-MM-dd";

		/// <summary>
		/// The ampersand is replaced first so entities added later are not escaped again; for
		/// example "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". A null string throws.
		/// </summary>
		public static string FormatForXML(string s)
		{
			return s.Replace("&", "&amp;").Replace("\"", "&quot;").Replace("'", "&apos;").Replace("<", "&lt;").Replace(">", "&gt;");
		}

		/// <summary>
		/// Converts by the SQL type name the reader reports. A bit becomes "1" or "0", and a date
		/// or datetime becomes yyyy-MM-dd with the time dropped. Any other type name falls through
		/// to GetString, which throws for data that is not a string. Every failure is rewrapped
		/// with the column name and its type.
		/// </summary>
		public static string ExtractString(SqlDataReader reader, int index)
		{
			string result;

			try
			{
				if (reader.IsDBNull(index))
				{
					result = null;
				}
				else
				{
					switch (reader.GetDataTypeName(index))
					{
						case @"bool":
						case @"bit":
							result = reader.GetBoolean(index) ? "1" : "0";
							break;

						case @"byte":
						case @"tinyint":
							result = reader.GetByte(index).ToString();
							break;

						case @"int":
						case @"Int32":
							result = reader.GetInt32(index).ToString();
							break;

						case @"decimal":
						case @"numeric":
						case @"money":
							result = Formater.ToString(reader.GetDecimal(index), false);
							break;

						case @"float":
							result = Formater.ToString(reader.GetDouble(index), false);
							break;

						case @"date":
						case @"datetime":
							result = reader.GetDateTime(index).ToString(DateFormat);
							break;

						default:
							switch (reader.GetName(index))
							{
								// These three columns go into the output without escaping; every
								// other text column is XML-escaped.
								case "JurPersonLicenses":
								case "SalesPointLicenses":
								case "SalesPointTerStructure":
									result = reader.GetString(index);
									break;

								default:
									result = ExportUtils.FormatForXML(reader.GetString(index));
									break;
							}
							break;
					}
				}
			}
			catch (Exception ex)
			{
				throw new Exception(String.Format(@"Исключение в поле {0} [{1}]", reader.GetName(index), reader.GetDataTypeName(index)), ex);
			}
			return result;
		}

		/// <summary>
		/// Uses the same yyyy-MM-dd format as the date columns, so standalone dates match the
		/// exported rows.
		/// </summary>
		public static string ExtractString(DateTime date)
		{
			return date.ToString(DateFormat);
		}
	}
}
