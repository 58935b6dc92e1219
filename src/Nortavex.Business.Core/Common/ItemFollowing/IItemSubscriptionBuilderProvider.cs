/*
 * Declares checking BOID support and getting the matching subscription builder.
 */
namespace Nortavex.Business.Common.ItemFollowing
{
    public interface IItemSubscriptionBuilderProvider
    {
        bool BusinessObjectSupported(long boid);
        IItemSubscriptionBuilder GetItemSubscriptionBuilder(long boid);
    }
}
