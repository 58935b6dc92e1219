namespace Nortavex.Business.Finance.Dunning
{
    /// <summary>A customer's own IDunningGrouping that another part registers in the container; when one is
    /// registered, Startup serves IDunningGrouping with it in place of the built-in one.</summary>
    public interface ICustomDunningGrouping : IDunningGrouping
    {
    }
}
