/*
 * Builds subjects and HTML bodies for meeting e-mails: invitations and cancellations, plus
 * accepted, tentative and declined replies. Both public methods resolve the language culture and
 * fill the shared placeholders: date/time text, location, subject, organizer and attendee list.
 * Each then adds its own values, renders a template picked from the invitation method or reply
 * status, and prefixes the subject with a translated caption. Names and e-mails are HTML-encoded
 * by hand and then added raw as mailto links.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using OblaTec.BW2Browser;
using Nortavex.Business.Common;
using Nortavex.Business.Common.HtmlTemplates;

namespace Nortavex.Business.CRM.Activity.Appointments.MeetingMessages
{
    public class MeetingMessageContentService : IMeetingMessageContentService
    {
        private readonly Portal portal;
        private readonly HtmlTemplateService htmlTemplateService;

        public MeetingMessageContentService(Portal portal)
        {
            this.portal = portal;
            htmlTemplateService = new HtmlTemplateService(portal, "CustomMeetingMessages",
                $"{nameof(Nortavex)}.{nameof(Business)}.{nameof(CRM)}.{nameof(Activity)}.{nameof(Appointments)}.{nameof(MeetingMessages)}.Templates");
        }

        public EmailMessageContent GetResponseContent(MeetingResponseSource source)
        {
            CultureInfo cultureInfo = portal.GetLanguageCulture(source.LanguageNumber);
            Replacements replacements = GetReplacements(source, cultureInfo);

            replacements.AddRaw("Organizer", GetOrganizerHtmlString(source.Organizer));
            // The replying attendee is added as its own HTML link, next to the full attendee list.
            replacements.AddRaw("Attendee", GetAttendeeHtmlString(source.Attendee));
            // Blank custom text falls back to a translated "not specified" caption.
            var customText = !string.IsNullOrWhiteSpace(source.CustomText)
                    ? source.CustomText
                             : portal.Translation.GetFieldCaption("CalendarMail.CustomText.NotSpecified", source.LanguageNumber.ToString("00"));
            replacements.Add("CustomText", customText);
            string responseContent = htmlTemplateService.GetTemplate(GetReplyTemplateName(source.Status), source.LanguageNumber, replacements);

            // The caption key is built from the status enum name, so Declined gives
            // "CalMailSubjectPrefix.Declined". The template lookup before it has already thrown
            // for any status other than the three replies.
            return new EmailMessageContent(portal.Translation.GetFieldCaption("CalMailSubjectPrefix." + source.Status, source.LanguageNumber.ToString("00")) + source.Subject, responseContent)

;
        }
        public EmailMessageContent GetRequestContent(MeetingRequestSource source)
        {
            CultureInfo cultureInfo = portal.GetLanguageCulture(source.LanguageNumber);
            Replacements replacements = GetReplacements(source, cultureInfo);

            // Non-blank remarks get two newlines appended as spacing; blank remarks give null.
            replacements.Add("Remarks", !string.IsNullOrWhiteSpace(source.Remarks) ? source.Remarks + "\n\n" : null);
            string responseContent = htmlTemplateService.GetTemplate(GetRequestTemplateName(source.CalendarInvitationMethod), source.LanguageNumber, replacements);

            string subject;
            switch (source.CalendarInvitationMethod)
            {
                case CalendarInvitationMethod.Request:
                    // A request uses the update caption when IsUpdate is set and the invitation
                    // caption otherwise; a cancellation has one caption.
                    subject = portal.Translation.GetFieldCaption(source.IsUpdate ? "CalMailSubjectPrefix.Update" : "CalMailSubjectPrefix.Invitation", source.LanguageNumber.ToString("00"));
                    break;
                case CalendarInvitationMethod.Cancel:
                    subject = portal.Translation.GetFieldCaption("CalMailSubjectPrefix.Cancellation", source.LanguageNumber.ToString("00"));
                    break;
                default: throw new NotImplementedException();
            }
            subject += source.Subject;

            return new EmailMessageContent(subject, responseContent);
        }
        private Replacements GetReplacements(MeetingMessageSource source, CultureInfo cultureInfo)
        {
            var replacements = new Replacements(cultureInfo);
            replacements.Add("DateTimeInformation", GetDateTimeInformation(source, cultureInfo));
            var location = !string.IsNullOrWhiteSpace(source.Location)
                    ? source.Location
                    : portal.Translation.GetFieldCaption("CalendarMail.Where.NotSpecified", source.LanguageNumber.ToString("00"));
            replacements.Add("Location", location);
            replacements.Add("Subject", source.Subject);
            replacements.AddRaw("Organizer", GetOrganizerHtmlString(source.Organizer));
            // Attendees are joined with the "</br>" string, and an empty list yields an empty
            // plain value. Attendees must be non-null, because Any is called on it.
            if (source.Attendees.Any())
            {
                replacements.AddRaw("Attendees", string.Join("</br>", source.Attendees.Select(attendee => GetAttendeeHtmlString(attendee))));
            }
            else
            {
                replacements.Add("Attendees", string.Empty);
            }

            return replacements;
        }
        private string GetOrganizerHtmlString(AppointmentOrganizer organizer)
        {
            // Name and address are HTML-encoded. The address appears twice, as the mailto target
            // and as visible text between encoded angle brackets: Name <a
            // href="mailto:mail">&lt;mail&gt;</a>.
            var sb = new StringBuilder(WebUtility.HtmlEncode(organizer.Name));
            string email = WebUtility.HtmlEncode(organizer.Email);
            sb.Append(" <a href=\"mailto:").Append(email).Append("\">").Append("&lt;").Append(email).Append("&gt;</a>");
            return sb.ToString();
        }
        private string GetAttendeeHtmlString(AppointmentAttendee attendee)
        {
            var sb = new StringBuilder();
            // The display name is shown only when the attendee links to a related item the portal
            // cache holds; otherwise only the leading space and the link remain.
            if (!attendee.RelatedItemUniqueId.IsEmpty && portal.Cache.CacheExists(attendee.RelatedItemUniqueId.Id))
            {
                sb.Append(WebUtility.HtmlEncode(portal.Cache.GetItemTextMedium(attendee.RelatedItemUniqueId.Id)));
            }
            string email = WebUtility.HtmlEncode(attendee.Email);
            sb.Append(" <a href=\"mailto:").Append(email).Append("\">").Append("&lt;").Append(email).Append("&gt;</a>");
            return sb.ToString();
        }
        private static string GetDateTimeInformation(MeetingMessageSource source, CultureInfo cultureInfo)
        {
            string dateTimeInformation;
            // Offsets are dropped; clock times print as stored and are labelled by TimeZoneName.
            DateTime start = source.Start.DateTime;
            DateTime end = source.End.DateTime;
            // All-day events show dates only, and timed events add short times. A same-day range
            // shows the date once, as "<long date> 09:00 - 10:00" when timed.
            if (source.IsAllDay)
            {
                if (start.Date == end.Date)
                {
                    dateTimeInformation = start.ToString("D", cultureInfo);
                }
                else
                {
                    dateTimeInformation = start.ToString("D", cultureInfo) + " - " + end.ToString("D", cultureInfo);
                }
            }
            else
            {
                if (start.Date == end.Date)
                {
                    dateTimeInformation = start.ToString("D", cultureInfo) + " " + start.ToString("t", cultureInfo) + " - " + end.ToString("t", cultureInfo);
                }
                else
                {
                    dateTimeInformation = start.ToString("D", cultureInfo) + " " + start.ToString("t", cultureInfo) + " - " +
                        end.ToString("D", cultureInfo) + " " + end.ToString("t", cultureInfo);
                }
            }
            dateTimeInformation += " (" + source.TimeZoneName + ")";

            // For a recurring meeting, the translated pattern text is appended after a comma
            // without its time interval, since the times are already shown above.
            if (source.RecurrencePattern != null)
            {
                // Resolved from the container on demand, because this static method has no
                // injected services.
                var recurrenceTranslationService = ContainerFactory.GetItem<IRecurrenceTranslationService>();
                LocalizableMessage messageWithoutTimeInterval = recurrenceTranslationService.GetLocalizableTextWithoutTimeInterval(source.RecurrencePattern);
                dateTimeInformation += ", " + LocalizableMessageTranslator.Translate(messageWithoutTimeInterval, source.LanguageNumber);
            }

            return dateTimeInformation;
        }
        /// <summary>
        /// Only Request and Cancel have templates; any other method throws
        /// ArgumentOutOfRangeException before the subject switch is reached.
        /// </summary>
        private static string GetRequestTemplateName(CalendarInvitationMethod calendarInvitationMethod)
        {
            switch (calendarInvitationMethod)
            {
                case CalendarInvitationMethod.Request: return "MeetingRequest";
                case CalendarInvitationMethod.Cancel: return "MeetingCancellation";
                default: throw new ArgumentOutOfRangeException(nameof(calendarInvitationMethod));
            }
        }
        /// <summary>
        /// Maps the three reply statuses to templates; any other status throws.
        /// </summary>
        private static string GetReplyTemplateName(CalendarInvitationParticipantStatus status)
        {
            switch (status)
            {
                case CalendarInvitationParticipantStatus.Accepted: return "MeetingResponseAccepted";
                case CalendarInvitationParticipantStatus.Tentative: return "MeetingResponseTentative";
                case CalendarInvitationParticipantStatus.Declined: return "MeetingResponseDeclined";
                default: throw new ArgumentOutOfRangeException(nameof(status));
            }
        }
    }
}
