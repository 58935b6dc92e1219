/*
 * Creates an email business item and offers hooks that run before and after saving it and after
 * saving its attachments.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.CRM.Activity
{
    public interface IEmailBuilder
    {
        Email CreateBusinessItem();

        void BeforeSaveBusinessItem(Email businessItem);
        void AfterSaveBusinessItem(Email businessItem);
        void AfterSaveAttachments(Email businessItem);
    }

}
