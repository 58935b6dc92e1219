/*
 * Pairs an item's unique id with the type of business email wanted for it.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.ItemEmails
{
    public class BusinessItemEmailCommand
    {
        public ItemUniqueId UniqueId
        { get; set; }

        public BusinessItemEmailType EmailType
        { get; set; }
    }
}
