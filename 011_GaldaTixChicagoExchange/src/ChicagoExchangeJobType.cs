/*
 * Selects which schedule and exchange operation a ChicagoExchangeJob uses.
 */
namespace GaldaTix.ChicagoExchange {
	internal enum ChicagoExchangeJobType {
		Export, ExportRest, Import
	}
}
