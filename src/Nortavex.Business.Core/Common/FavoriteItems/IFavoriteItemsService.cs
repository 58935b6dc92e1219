/*
 * Declares adding and removing favorites by arrays of item ids and BOIDs.
 */
namespace Nortavex.Business.Common.FavoriteItems
{
    public interface IFavoriteItemsService
    {
        void AddToFavorites(long[] ItemIDs, long[] BOIDs);
        void RemoveFromFavorites(long[] ItemIDs, long[] BOIDs);
    }
}
