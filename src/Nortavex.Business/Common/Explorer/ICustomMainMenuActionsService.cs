namespace Nortavex.Business.Common.Explorer
{
    /// <summary>A customer's own IMainMenuActionsService that another part registers in the container; when one is
    /// registered, Startup serves IMainMenuActionsService with it in place of the built-in one.</summary>
    public interface ICustomMainMenuActionsService : IMainMenuActionsService
    {
    }
}
