/*
 * Declares an item email service with an Order, a settable CreateMode, an applicability check per
 * item, and email creation that returns either an id or a business item.
 */
using OblaTec.BW2Browser.BusinessObjects;
using System.Threading.Tasks;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common.ItemEmails
{
    public interface IBusinessItemEmailService
    {
        int Order { get; }
        BusinessItemEmailCreateMode CreateMode { get; set; }

        bool IsApplicable(ItemUniqueId itemUniqueId);
        Task<ItemUniqueId> CreateEmailAccordingToMode(BusinessItemEmailCommand command);
        Task<BusinessItem> CreateEmail(BusinessItemEmailCommand command);
    }
}
