/*
 * Declares asynchronous lookups for hotfix items by portal version, local new-version state, and a
 * newer updater version.
 */
using System.Threading.Tasks;

namespace Nortavex.PrimeUpdate
{
    public interface INewVersionProvider
    {
        Task<HotFixItems> GetHotFixItems(string portalVersion);
        Task<bool> HasLocalVersions();
        Task ClearLocalNewVersions();

        Task<string> GetNewVersionForPrimeUpdater(string version);
        string GetPrimeUpdaterVersionUri();
    }
}
