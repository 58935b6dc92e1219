/*
 * Declares reading an item's email address by unique id or by plain id.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public interface IEmailAddressService
    {
        string GetItemEmailAddress(ItemUniqueId uniqueId);

        string GetItemEmailAddress(long id);
    }
}
