/*
 * Declares selecting an email account by address or by id with a bool result. It also declares
 * reading the account's info, format, purpose, original content, sender lists and reply sender.
 */
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.EmailAccountInfos
{
    public interface IEmailAccountInfoProvider
    {
        EmailFormat Format { get; }
        EmailPurpose Purpose { get; }
        OriginalEmailContent OriginalContent { get; }
        
        bool SetEmailAccountInfo(string emailAddress);
        bool SetEmailAccountInfo(long emailAccountId);
        EmailAccountInfo GetEmailAccountInfo();
        string[] GetSenderList();
        string[] GetSenderList(long ownerId);
        string GetReplySender(string[] recipientEmails);
    }
}
