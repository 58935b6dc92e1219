/*
 * Turns MIME bytes into a saved email item and returns a string, and turns emails back into bytes;
 * a flag toggles adding a calendar attachment.
 */
using OblaTec.BusinessSuite.Activities;

namespace Nortavex.Business.CRM.Activity
{
    public interface IEmailConverter
    {
        string ConvertToBusinessItemAndSave(IEmailBuilder builder, IConverterPortalStorage storage, byte[] mimeContentContent, long emailAcountId);

        byte[] ConvertToBytes(long primeEmailId);

        byte[] ConvertToBytes(Email email);

        byte[] ConvertToBytes(CalendarEmail email);

        bool AddiCalAttachment { get; set; }
    }
}
