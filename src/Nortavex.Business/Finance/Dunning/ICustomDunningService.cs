namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>A customer's own IDunningService that another part registers in the container; when one is
    /// registered, Startup serves IDunningService with it in place of the built-in one.</summary>
    public interface ICustomDunningService : IDunningService
    {
    }
}
