namespace GaldaTix.WebMagazinSync.Import
{
	/// <summary>
	/// Измененый документ.
	/// </summary>
	internal sealed class ChangedDocument
	{
		private readonly int idRecord;
		private readonly string guid;
		private readonly string status;
		private readonly int idStatus;


		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="idRecord">Код записи.</param>
		/// <param name="guid">Идентификатор документа.</param>
		/// <param name="status">Статус.</param>
		/// <param name="idStatus">Код статуса подтверждения.</param>
		public ChangedDocument(int idRecord, string guid, string status, int idStatus)
		{
			this.idRecord = idRecord;
			this.guid = guid;
			this.status = status;
			this.idStatus = idStatus;
		}


		/// <summary>
		/// Возвращает статус.
		/// </summary>
		public string Status
		{
			get { return status; }
		}


		/// <summary>
		/// Возвращает гуид документа.
		/// </summary>
		public string Guid
		{
			get { return guid; }
		}


		/// <summary>
		/// Возвращает код записи.
		/// </summary>
		public int IdRecord
		{
			get { return idRecord; }
		}


		/// <summary>
		/// Возвращает код статуса.
		/// </summary>
		public int IdStatus
		{
			get { return idStatus; }
		}
	}
}
