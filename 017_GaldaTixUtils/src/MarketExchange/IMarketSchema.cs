/*
 * Common read-only view of import and export schemas, so a schedule can link to either kind.
 */
namespace GaldaTix.Utils.MarketExchange
{
    public interface IMarketSchema
    {
        bool IsImportSchema { get; }

        int Id { get; }

        string Name { get; }

        string TemplateFilePath { get; }

        int HeaderRowNumber { get; }
    }
}
