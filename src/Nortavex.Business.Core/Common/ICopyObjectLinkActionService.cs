using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// A service to copy link to <see cref="OblaTec.BW2Browser.BusinessObjects.BusinessItem"/> via outlook or clipboard
    /// </summary>
    public interface ICopyObjectLinkActionService
    {
        /// <summary>
        /// Gives a link to the item on the clipboard or in a new email.
        /// </summary>
        void CopyLinkToClipboard(ItemUniqueId itemUniqueId);
        void CreateLinkEmail(ItemUniqueId itemUniqueId);
    }
}
