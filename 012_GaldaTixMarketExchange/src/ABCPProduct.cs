/*
 * Holds one order position as ReadFromJToken fills it: brand, article number, description,
 * quantity, sale and purchase prices, and distributor id and name.
 */
namespace GaldaTix.MarketExchange {
	public class ABCPProduct {
		public long Id;

		public string Brand;
		public string Number;
		public string Description;
		public string Status;
		public string Comment;

		public double Quantity;
		public double PriceOut;
		public double PriceIn;

		public long DistributorExternalId;
		public string DistributorWebSite;

		public int WarrantyPeriod;
	}
}
