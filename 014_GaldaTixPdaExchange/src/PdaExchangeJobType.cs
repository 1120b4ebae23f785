/*
 * Names the three exchange jobs: full export, rest export and import.
 */
namespace GaldaTix.PdaExchange
{
    internal enum PdaExchangeJobType
    {
        Export,
        ExportRest,
        Import,
    }
}
