namespace Nortavex.Business.Common.ItemFollowing
{
    /// <summary>A customer's own IItemSubscriptionBuilderProvider that another part registers in the container; when one is
    /// registered, Startup serves IItemSubscriptionBuilderProvider with it in place of the built-in one.</summary>
    public interface ICustomItemSubscriptionBuilderProvider : IItemSubscriptionBuilderProvider
    {
    }
}
