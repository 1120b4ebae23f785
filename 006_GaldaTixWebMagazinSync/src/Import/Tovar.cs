namespace GaldaTix.WebMagazinSync.Import
{
	/// <summary>
	/// Товар документа.
	/// </summary>
	internal sealed class Tovar
	{
		/// <summary>
		/// Товар документа.
		/// </summary>
		/// <param name="кодЗаписи">Код записи.</param>
		/// <param name="кодДокумента">Код документа.</param>
		/// <param name="кодТовара">Код товара.</param>
		/// <param name="количество">Количество</param>
		/// <param name="примечание">Примечание товара.</param>
		/// <param name="guid">Идентификатор товара.</param>
		public Tovar(int кодЗаписи, int кодДокумента, int кодТовара, decimal количество, string примечание, string guid)
		{
			КодЗаписи = кодЗаписи;
			КодДокумента = кодДокумента;
			КодТовара = кодТовара;
			Количество = количество;
			Примечание = примечание;
			Guid = guid;
		}


		/// <summary>
		/// Код записи.
		/// </summary>
		public int КодЗаписи { get; private set; }


		/// <summary>
		/// Код документа.
		/// </summary>
		public int КодДокумента { get; private set; }


		/// <summary>
		/// Код товара.
		/// </summary>
		public int КодТовара { get; private set; }


		/// <summary>
		/// Количество.
		/// </summary>
		public decimal Количество { get; private set; }


		/// <summary>
		/// Примечание товара.
		/// </summary>
		public string Примечание { get; private set; }


		/// <summary>
		/// Идентификатор товара.
		/// </summary>
		public string Guid { get; private set; }
	}
}
