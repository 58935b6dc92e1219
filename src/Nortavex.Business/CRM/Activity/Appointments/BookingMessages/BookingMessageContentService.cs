/*
 * Builds the subject and HTML body of customer booking e-mails from a BookingMessageSource.
 * GetRequestContent resolves the language's culture, collects the placeholder values, renders the
 * template chosen by message type, and prefixes the subject with a translated caption for that
 * type. Dates are formatted in the target culture with the time zone name appended. The link
 * points to a token path under the server base address.
 */
using System;
using System.Globalization;
using OblaTec.BW2Browser;
using Nortavex.Business.Common;
using Nortavex.Business.Common.HtmlTemplates;
using static Nortavex.Business.Constants.VNextIntegration;
using Nortavex.Business.CRM.Activity.Appointments.MeetingMessages;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Activity.Appointments.BookingMessages
{
    public class BookingMessageContentService : IBookingMessageContentService
    {
        private readonly Portal portal;
        private readonly HtmlTemplateService htmlTemplateService;

        public BookingMessageContentService(Portal portal)
        {
            this.portal = portal;
            // The template location string is this class's namespace with ".Templates" appended,
            // built from nameof parts.
            htmlTemplateService = new HtmlTemplateService(portal, "CustomBookingMessages",
                $"{nameof(Nortavex)}.{nameof(Business)}.{nameof(CRM)}.{nameof(Activity)}.{nameof(Appointments)}.{nameof(BookingMessages)}.Templates");
        }

        public EmailMessageContent GetRequestContent(BookingMessageSource source)
        {
            CultureInfo cultureInfo = portal.GetLanguageCulture(source.LanguageNumber);
            Replacements replacements = GetReplacements(source, cultureInfo);

            string responseContent = htmlTemplateService.GetTemplate(GetRequestTemplateName(source.MessageType), source.LanguageNumber, replacements);

            string subject;
            // Each known type picks its own caption key. The language number is padded to two
            // digits, so 7 becomes "07".
            switch (source.MessageType)
            {
                case BookingMessageType.Creation:
                    subject = portal.Translation.GetFieldCaption("AppointmentBookingMail.CreationSubjectPrefix", source.LanguageNumber.ToString("00"));
                    break;
                case BookingMessageType.Update:
                    subject = portal.Translation.GetFieldCaption("AppointmentBookingMail.UpdateSubjectPrefix", source.LanguageNumber.ToString("00"));
                    break;
                case BookingMessageType.Cancellation:
                    subject = portal.Translation.GetFieldCaption("AppointmentBookingMail.CancellationSubjectPrefix", source.LanguageNumber.ToString("00"));
                    break;
                case BookingMessageType.Reminder:
                    subject = portal.Translation.GetFieldCaption("AppointmentBookingMail.ReminderSubjectPrefix", source.LanguageNumber.ToString("00"));
                    break;
                default: throw new NotImplementedException();
            }
            // The source subject follows the prefix directly, so any separator must be part of the
            // caption.
            subject += source.Subject;

            return new EmailMessageContent(subject, responseContent);
        }
        private Replacements GetReplacements(BookingMessageSource source, CultureInfo cultureInfo)
        {
            var replacements = new Replacements(cultureInfo);
            replacements.Add("DateTimeInformation", GetDateTimeInformation(source.Start, source.End, source.TimeZoneName, cultureInfo));
            // Without both original dates, the original block repeats the current times, so the
            // OriginalDateTimeInformation placeholder is always filled.
            string originalDateTimeInformation = (source.OriginalStart.HasValue && source.OriginalEnd.HasValue)
                ? GetDateTimeInformation(source.OriginalStart.Value, source.OriginalEnd.Value, source.TimeZoneName, cultureInfo)
                : GetDateTimeInformation(source.Start, source.End, source.TimeZoneName, cultureInfo);
            replacements.Add("OriginalDateTimeInformation", originalDateTimeInformation);
            // Blank or whitespace-only locations fall back to a translated "not specified"
            // caption.
            var location = !string.IsNullOrWhiteSpace(source.Location)
                ? source.Location
                : portal.Translation.GetFieldCaption("CalendarMail.Where.NotSpecified", source.LanguageNumber.ToString("00"));
            replacements.Add("Location", location);
            replacements.Add("Subject", source.Subject);
            // A null Employee gives null name and e-mail values rather than an exception.
            replacements.Add("Employee", source.Employee?.Name);
            replacements.Add("EmployeeEmail", source.Employee?.Email);
            replacements.AddRaw("Url", GetUrl(source));
            return replacements;
        }
        private static string GetDateTimeInformation(DateTimeOffset startOffset, DateTimeOffset endOffset, string timeZoneName, CultureInfo cultureInfo)
        {
            string dateTimeInformation;
            // .DateTime drops the offset and keeps the clock time as stored, so the times print as
            // given in the command and TimeZoneName labels them.
            DateTime start = startOffset.DateTime;
            DateTime end = endOffset.DateTime;
            // On the same calendar day the date appears once, as "<long date> 10:00 - 11:00
            // (zone)"; otherwise both ends carry a full date and time.
            if (start.Date == end.Date)
            {
                dateTimeInformation = start.ToString("D", cultureInfo) + " " + start.ToString("t", cultureInfo) + " - " + end.ToString("t", cultureInfo);
            }
            else
            {
                dateTimeInformation = start.ToString("D", cultureInfo) + " " + start.ToString("t", cultureInfo) + " - " +
                    end.ToString("D", cultureInfo) + " " + end.ToString("t", cultureInfo);
            }
            dateTimeInformation += " (" + timeZoneName + ")";

            return dateTimeInformation;
        }
        /// <summary>
        /// Appends appointments/bookings/{token} to the server base address; the Guid prints in its
        /// default hyphenated 32-hex-digit form.
        /// </summary>
        private string GetUrl(BookingMessageSource source)
        {
            return UrlHelper.Combine(Registry.ServerBaseAddress.Value, $"appointments/bookings/{source.TokenGuid}");
        }
        /// <summary>
        /// Maps each message type to its template name; any other value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        private static string GetRequestTemplateName(BookingMessageType messageType)
        {
            switch (messageType)
            {
                case BookingMessageType.Creation: return "AppointmentCreated";
                case BookingMessageType.Update: return "AppointmentUpdated";
                case BookingMessageType.Cancellation: return "AppointmentCancellation";
                case BookingMessageType.Reminder: return "AppointmentReminder";
                default: throw new ArgumentOutOfRangeException(nameof(messageType));
            }
        }
    }
}
