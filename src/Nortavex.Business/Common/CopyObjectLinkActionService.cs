/*
 * Produces a link to a business item and either places it on the clipboard or starts a new email
 * containing it. Both paths go through GetBusinessItemLink, which opens the item only long enough
 * to build the link.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using System.Windows.Forms;
using Nortavex.Controls;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public class CopyObjectLinkActionService : ICopyObjectLinkActionService
    {
        private readonly Portal portal;

        public CopyObjectLinkActionService(Portal portal)
        {
            this.portal = portal;
        }

        public void CopyLinkToClipboard(ItemUniqueId itemUniqueId)
        {
            var businessItemLink = GetBusinessItemLink(itemUniqueId);
            // The HTML is wrapped in the header format the Windows clipboard expects for HTML
            // data. Plain text and RTF versions are added alongside, so each target application
            // can pick the format it reads.
            var htmlFormat = DevExpress.Office.Utils.ClipboardFormatHtmlHelper.GetHtmlClipboardFormat("<html><body>" + businessItemLink.Html + "</body></html>");

            var data = new DataObject();
            data.SetData(DataFormats.Text, businessItemLink.Text);
            data.SetData(DataFormats.Html, htmlFormat);
            data.SetData(DataFormats.Rtf, businessItemLink.Rtf);

            Clipboard.SetDataObject(data);
        }

        public void CreateLinkEmail(ItemUniqueId itemUniqueId)
        {
            var businessItemLink = GetBusinessItemLink(itemUniqueId);
            var newEmail = portal.CreateItem(portal.EmailBusinessObjectGUID, false);
            newEmail.Properties["Activity_AssignedTo_Personnel_ID"].Value = portal.User.ID;
            // The new email is assigned to the current user, and its remarks hold the link's HTML
            // between non-breaking spaces.
            newEmail.Properties["Activity_Remarks"].Value =
                "<html><body>&nbsp;" + businessItemLink.Html + "&nbsp;</body></html>";
            newEmail.Show();
        }

        private BusinessItemLink GetBusinessItemLink(ItemUniqueId itemUniqueId)
        {
            BusinessSuiteBase item = null;
            try
            {
                // The finally block closes the opened item whether link creation succeeds or
                // throws.
                item = portal.OpenTypedItem<BusinessSuiteBase>(itemUniqueId, BusinessItem.OpenStyle.Normal);
                return item.CreateBusinessItemLink();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }
    }
}
