namespace Nortavex.Business.CRM.Accounts
{
    /// <summary>A customer's own IMatchFinder that another part registers in the container; when one is
    /// registered, Startup serves IMatchFinder with it in place of the built-in one.</summary>
    public interface ICustomMatchFinder : IMatchFinder
    {
    }
}
