/*
 * Reads and changes the user's list of business object ids for creation, and checks the general
 * list. It also sets favorite ids and reads the default email account id, which may be null.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Business.Common.Explorer
{
    public interface IExplorerRepository
    {
        bool ContainsInUserCreateBusinessObjectIds(long boId);
        bool ContainsInGeneralCreateBusinessObjectIds(long boId);
        Task RemoveUserCreateBusinessObjectId(long boId);
        Task AddUserCreateBusinessObjectId(long boId);
        Task SetUserFavoriteIds(IEnumerable<long> ids);
        Task<IEnumerable<long>> GetUserCreateBusinessObjectIds();
        Task<long?> GetUserDefaultEmailAccountId();
    }
}
