/*
 * Turns the JSON array returned by the ABCP orders request into ABCPDocument objects. Each
 * document holds its positions as ABCPProduct items. Documents whose comment equals the fixed text
 * checked in the loop are skipped, and every other array element becomes one document in source
 * order.
 */
using System;
using System.Collections.Generic;

namespace GaldaTix.MarketExchange {
	public class ABCPDocument {
		public List<ABCPProduct> Products = new List<ABCPProduct>();
		public long Id;
		public DateTime Date;
		public DateTime DateUpdated;
		public long PartnerId;
		public double Sum;
		public string Comment;
		public long StoreExternalId;

		/// <summary>
		/// Each field read below must be present and convertible, because the explicit casts fail
		/// on missing or mismatched values instead of falling back to defaults.
		/// </summary>
		public static List<ABCPDocument> ReadFromJToken( Newtonsoft.Json.Linq.JToken docsToken ) {
			List<ABCPDocument> importDocs = new List<ABCPDocument>();
			foreach( var doc in docsToken ) {
				// A document without a comment key makes ToString throw here; an exact match on
				// this text drops the whole document, positions included.
				if( doc["comment"].ToString() == "Коррекция сальдо" ) continue;
				var importDoc = new ABCPDocument {
					Id = (long)doc["number"],
					PartnerId = (long)doc["userId"],
					Sum = (double)doc["sum"],
					Date = (DateTime)doc["date"],
					DateUpdated = (DateTime)doc["dateUpdated"],

					Comment = (string)doc["comment"],
					StoreExternalId = (long)doc["deliveryOfficeId"],
				};

				foreach( var position in doc["positions"] ) {
					var product = new ABCPProduct {
						Id = (int)position["id"],
						Brand = (string)position["brand"],
						Number = (string)position["number"],
						Description = (string)position["description"],
						Quantity = (double)position["quantity"],
						PriceOut = (double)position["priceOut"],
						PriceIn = (double)position["priceIn"],
						DistributorExternalId = (long)position["distributorId"],
						DistributorWebSite = (string)position["distributorName"],
						WarrantyPeriod = (int)position["statusCode"],
					};
					importDoc.Products.Add( product );
				}
				importDocs.Add( importDoc );
			}
			return importDocs;
		}
	}
}
