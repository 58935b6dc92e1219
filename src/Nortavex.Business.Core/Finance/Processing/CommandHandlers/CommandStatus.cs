/*
 * Two outcomes for a command; Success is 0, the enum's default.
 */
namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public enum CommandStatus
    {
        Success,
        Fail
    }
}
