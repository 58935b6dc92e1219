/*
 * Lists two item email types: web link is 1 and attachment is 2.
 */
namespace Nortavex.Business.Common.ItemEmails
{
    public enum BusinessItemEmailType
    {
        WebLink = 1,
        Attachment = 2
    }
}
