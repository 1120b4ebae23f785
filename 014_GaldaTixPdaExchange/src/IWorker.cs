/*
 * A disposable unit of work whose single DoWork call performs the job.
 */
namespace GaldaTix.PdaExchange
{
    using System;

    public interface IWorker : IDisposable
    {
        void DoWork();
    }

}
