/*
 * Base for the commands that carry one newly built document.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public abstract class CreateDocumentCommand : ICommand
    {
        public DocumentData Document { get; protected set; }
    }
}
