/*
 * Carries the outcome of running one command: the command itself, a success or fail status and,
 * for failures, a message. Success leaves Message null.
 */
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CommandResult
    {
        public ICommand Command { get; set; }

        public CommandStatus Status { get; set; }
        public string Message { get; set; }

        public static CommandResult Success(ICommand command)
        {
            return new CommandResult {Status = CommandStatus.Success, Command = command};
        }

        public static CommandResult Fail(ICommand command, string message)
        {
            return new CommandResult {Status = CommandStatus.Fail, Command = command, Message = message};
        }
    }
}
