/*
 * Declares checking whether an item id has a status subscription.
 */
namespace Nortavex.Business.Common.ItemFollowing
{
    public interface IItemStatusSubscriptionCache
    {
        bool IsItemSubscribed(long itemID);
    }
}
