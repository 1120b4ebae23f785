using System;

namespace GaldaTix.ChicagoExchange {
	// Описывает класс, выполняющий работу по таймеру
	internal interface IWorker: IDisposable {
		void DoWork();
	}
}
