/*
 * Declares an optional maximum folder count and a folder filter id.
 */
namespace Nortavex.Business.Common
{
    public interface IItemFolders
    {
        uint? GetMaxFolders();

        long GetFolderFilterId();
    }
}
