/*
 * Marker command that clears debtor documents using the shared clearing data.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class ClearDebtorDocumentsCommand : ClearDocumentsCommand
    {
    }
}
