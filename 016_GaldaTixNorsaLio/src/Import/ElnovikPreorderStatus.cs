namespace GaldaTix.NorsaLio.Import
{
	/// <summary>
	/// Статус заказа ЕЭДЦ; число уходит в ЕЭДЦ как @NEW_STATUS
	/// </summary>
	public enum ElnovikPreorderStatus
	{
		Новый = 0,
		ПереданоВКис = 1,
		Ошибка = 2,
		НекорректныйДокумент = 3
	}
}
