namespace Nortavex.Business.Common.ItemFollowing
{
    /// <summary>A customer's own IItemAssignmentEntryProvider that another part registers in the container; when one is
    /// registered, Startup serves IItemAssignmentEntryProvider with it in place of the built-in one.</summary>
    public interface ICustomItemAssignmentEntryProvider : IItemAssignmentEntryProvider
    {
    }
}
