/*
 * Base for exchange jobs, carrying the two values that place a job: the market database name and
 * the web shop id, both fixed at construction and only readable.
 */
namespace GaldaTix.WebMagazinSync
{
	public class ExchangeJob
	{
		private readonly string marketBaseName;
		private readonly int idWebMagazin;
		
		public ExchangeJob(string marketBaseName, int idWebMagazin)
		{
			this.marketBaseName = marketBaseName;
			this.idWebMagazin = idWebMagazin;
		}
		
		public string MarketBaseName
		{
			get {return marketBaseName;}
		}
		public int IdWebMagazin
		{
			get {return idWebMagazin;}
		}
	}
}
