using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public interface ICommandHandler
    {
        /// <summary>
        /// Handles one command within the shared processing context.
        /// </summary>
        void Handle(ICommand command, ProcessingContext context);
    }
}
