using System;

namespace GaldaTix.WebMagazinSync.Import
{
	/// <summary>
	/// Документ.
	/// </summary>
	internal sealed class Document
	{
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="кодДокумента">Код документа.</param>
		/// <param name="номерДокумента">Номер документа.</param>
		/// <param name="дата">Дата документа.</param>
		/// <param name="примечаниеКДокументу">Примечание к документу.</param>
		/// <param name="кодДоговора">Код договора.</param>
		/// <param name="кодТипаОперации">Код типа операции.</param>
		/// <param name="сумма">Сумма документа.</param>
		/// <param name="guid">Идентификатор документа.</param>
		/// <param name="статус">Статус документа.</param>
		/// <param name="фирма">Фирма документа.</param>
		/// <param name="кодПартнера">Код партнёра.</param>
		/// <param name="кодФизлица">Код физического лица.</param>
		/// <param name="кодРазделаПрограммы">Код раздела программы.</param>
		public Document(int кодДокумента,
		                string номерДокумента,
		                DateTime дата,
		                string примечаниеКДокументу,
		                int кодДоговора,
		                int кодТипаОперации,
		                decimal сумма,
		                string guid,
		                string статус,
		                string фирма,
		                int кодПартнера,
		                int кодФизлица,
		                int кодРазделаПрограммы)
		{
			КодДокумента = кодДокумента;
			НомерДокумента = номерДокумента;
			Дата = дата;
			ПримечаниеКДокументу = примечаниеКДокументу;
			КодДоговора = кодДоговора;
			КодТипаОперации = кодТипаОперации;
			Сумма = сумма;
			Guid = guid;
			Статус = статус;
			Фирма = фирма;
			КодПартнера = кодПартнера;
			КодФизлица = кодФизлица;
			КодРазделаПрограммы = кодРазделаПрограммы;
		}


		/// <summary>
		/// Возвращает код документа.
		/// </summary>
		public int КодДокумента { get; private set; }


		/// <summary>
		/// Возвращает номер документа.
		/// </summary>
		public string НомерДокумента { get; private set; }


		/// <summary>
		/// Возвращает дату документа.
		/// </summary>
		public DateTime Дата { get; private set; }


		/// <summary>
		/// Возвращает примечание к документу.
		/// </summary>
		public string ПримечаниеКДокументу { get; private set; }


		/// <summary>
		/// Возвращает код договора.
		/// </summary>
		public int КодДоговора { get; private set; }


		/// <summary>
		/// Возвращает код типа операции.
		/// </summary>
		public int КодТипаОперации { get; private set; }


		/// <summary>
		/// Возвращает сумму документа.
		/// </summary>
		public decimal Сумма { get; private set; }


		/// <summary>
		/// Возвращает идентификатор документа.
		/// </summary>
		public string Guid { get; private set; }


		/// <summary>
		/// Возвращает или задаёт статус документа.
		/// </summary>
		public string Статус { get; set; }


		/// <summary>
		/// Возвращает Фирму документа.
		/// </summary>
		public string Фирма { get; private set; }


		/// <summary>
		/// Возвращает код партнёра.
		/// </summary>
		public int КодПартнера { get; private set; }


		/// <summary>
		/// Возвращает код физического лица.
		/// </summary>
		public int КодФизлица { get; private set; }


		/// <summary>
		/// Возвращает код раздела программы.
		/// </summary>
		public int КодРазделаПрограммы { get; private set; }
	}
}
