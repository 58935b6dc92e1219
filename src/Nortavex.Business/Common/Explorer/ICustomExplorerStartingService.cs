namespace Nortavex.Business.Common.Explorer
{
    /// <summary>A customer's own IExplorerStartingService that another part registers in the container; when one is
    /// registered, Startup serves IExplorerStartingService with it in place of the built-in one.</summary>
    public interface ICustomExplorerStartingService : IExplorerStartingService
    {
    }
}
