/*
 * Declares two contracts over MailBee MailMessage objects. One takes a message to work from. The
 * other converts between mail messages and CRM email or calendar-email business items in both
 * directions, and sets a message ID on an email item.
 */
using OblaTec.BusinessSuite.Activities;
using MailBee.Mime;
using Nortavex.Business.CRM.Activity;

namespace Nortavex.Connectivity.Mime.Mail
{
    public interface IMailBeeBuilder
    {
        void SetMessage(MailMessage message);
    }

    public interface IMailBeeConverter
    {
        string ConvertToBusinessItemAndSave(MailMessage message, IConverterPortalStorage storage, IEmailBuilder builder, long emailAccountId);
        void RestoreToBusinessItem(MailMessage message, IConverterPortalStorage storage, Email email);
        MailMessage ConvertToMailMessage(long primeEmailId);
        MailMessage ConvertToMailMessage(Email email);
        MailMessage ConvertToMailMessage(CalendarEmail email);
        void SetMessageId(Email biEmail, MailMessage message);
    }
}
