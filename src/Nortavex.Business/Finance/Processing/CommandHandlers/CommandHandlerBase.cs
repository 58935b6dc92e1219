/*
 * Stores the Portal given at construction for derived handlers. It adapts the untyped
 * ICommandHandler.Handle to a typed abstract Handle by casting the command to TCommand.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public abstract class CommandHandlerBase<TCommand> : ICommandHandler where TCommand : Commands.ICommand
    {
        protected Portal Portal { get; }

        protected CommandHandlerBase(Portal portal)
        {
            Portal = portal;
        }

        void ICommandHandler.Handle(Commands.ICommand command, ProcessingContext context)
        {
            // A command of any other type makes this cast throw InvalidCastException.
            Handle((TCommand) command, context);
        }
 
        public abstract void Handle(TCommand command, ProcessingContext context);
    }
}
