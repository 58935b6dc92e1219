/*
 * Marker command that clears creditor documents using the shared clearing data.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class ClearCreditorDocumentsCommand : ClearDocumentsCommand
    {
    }
}
