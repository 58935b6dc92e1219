namespace Nortavex.Business.Finance.Processing.Commands
{
    /// <summary>
    /// One step of processing a financial statement; a command handler carries it out.
    /// </summary>
    public interface ICommand
    {
    }
}
