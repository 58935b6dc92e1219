/*
 * Bundles the database script object that command handlers work through with a flag marking
 * account statement processing; both are fixed at construction.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class ProcessingContext
    {
        public DBScript DbScript { get; }

        public bool IsProcessingAccountStatement { get; }

        public ProcessingContext(DBScript dbs, bool isProcessingAccountStatement)
        {
            DbScript = dbs;
            IsProcessingAccountStatement = isProcessingAccountStatement;
        }
    }
}
