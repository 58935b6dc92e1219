namespace Nortavex.Business.Finance.PostingPeriod
{
    /// <summary>A customer's own IPostingPeriodPermissionService that another part registers in the container; when one is
    /// registered, Startup serves IPostingPeriodPermissionService with it in place of the built-in one.</summary>
    public interface ICustomPostingPeriodPermissionService : IPostingPeriodPermissionService
    {
    }
}
