/*
 * Declares account and contact lookups that each turn a verification model into a sequence of item
 * unique ids.
 */
using System.Collections.Generic;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Accounts
{
    public interface IMatchFinder
    {
        IEnumerable<ItemUniqueId> FindAccountMatch(VerificationAccountModel model);
        IEnumerable<ItemUniqueId> FindContactMatch(VerificationContactModel model);
    }
}
