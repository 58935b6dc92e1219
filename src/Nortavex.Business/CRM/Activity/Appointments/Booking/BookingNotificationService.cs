/*
 * Handles queued booking commands: each handler notifies staff where needed, then emails the
 * booking's customer. Created, updated and cancelled bookings follow the same order: build
 * notification parameters, notify the administration team and the assigned employee, resolve the
 * organizer and the message language, build the email, then in one transactional DBScript schedule
 * it for now, add an .ics attachment and execute. Reminders skip the notifications and the
 * attachment and instead stamp the reminder-sent date in the same script. The notifications are
 * issued before that script and are not part of it.
 */
using System;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Activity.Appointments.BookingMessages;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.Common;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using static Nortavex.Business.Constants.Activities.Objects;
using static Nortavex.Business.Constants.Organization.Objects;
using static Nortavex.Business.Constants.VNextIntegration.Registry;

namespace Nortavex.Business.CRM.Activity.Appointments.Booking
{
    /// <summary>
    /// Common booking payload read by every handler; EmployeeId identifies the organizer, and a
    /// non-null CreatedByUserId suppresses the administration-team notification.
    /// </summary>
    public abstract class QueueBookingCommand
    {
        public ItemUniqueId AppointmentUniqueId { get; set; }
        public long EmployeeId { get; set; }
        public Guid TokenGuid { get; set; }
        public string CustomerName { get; set; }
        public string CustomerEmail { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public string TimeZoneName { get; set; }
        public string Location { get; set; }
        public string Subject { get; set; }
        public long? CreatedByUserId { get; set; }
    }

    public class QueueBookingCreatedCommand : QueueBookingCommand { }

    public class QueueBookingUpdatedCommand : QueueBookingCommand
    {
        public DateTime OriginalStartDate { get; set; }
        public DateTime OriginalEndDate { get; set; }
    }

    public class QueueBookingReminderCommand : QueueBookingCommand { }

    /// <summary>
    /// CreateEmail resolves IEmailAddressService from ContainerFactory instead of using the
    /// injected field, and GetLanguageNumber resolves the language service the same way on each
    /// call.
    /// </summary>
    public class BookingNotificationService : IBookingNotificationService
    {
        private readonly Portal portal;
        private readonly IBookingMessageContentService bookingMessageContentService;
        private readonly IBusinessItemTextService businessItemTextService;
        private readonly IEmailAddressService emailAddressService;
        private readonly IBusinessNotificationService notificationService;
        private readonly IDocumentService documentService;
        private readonly ICalendarExporter calendarExporter;

        public BookingNotificationService(Portal portal,
            IBookingMessageContentService bookingMessageContentService,
            IBusinessItemTextService businessItemTextService,
            IEmailAddressService emailAddressService,
            IBusinessNotificationService notificationService,
            IDocumentService documentService,
            ICalendarExporter calendarExporter)
        {
            this.portal = portal;
            this.bookingMessageContentService = bookingMessageContentService;
            this.businessItemTextService = businessItemTextService;
            this.emailAddressService = emailAddressService;
            this.notificationService = notificationService;
            this.documentService = documentService;
            this.calendarExporter = calendarExporter;
        }

        public void HandleBookingCreated(QueueBookingCreatedCommand command)
        {
            // The subject key is the only difference between the created, updated and cancellation
            // notifications.
            var notificationParameters = CreateNotificationParameters(command, "AppointmentBooking.AdministrationTeamNotification.CreatedSubject");

            TryNotifyAdministrationTeam(command, notificationParameters);
            TryNotifyEmployee(command, notificationParameters);

            var organizer = GetAppointmentOrganizer(command);
            // The language is taken from the item that owns the customer's address, falling back
            // to the organizer and then to the portal.
            var languageNumber = GetLanguageNumber(organizer.UniqueId, command.CustomerEmail);

            var messageSource = new BookingMessageSource(command)
            {
                LanguageNumber = languageNumber,
                Employee = organizer
            };

            var customerEmail = CreateEmail(organizer, messageSource, command.CustomerEmail);

            // Scheduling the email and attaching the calendar file go into one script, so both are
            // written by the single Execute call at the end.
            using (var dbs = portal.CreateTransactionalDBScript())
            {
                customerEmail.SendEmailAtTime(dbs, DateTime.Now);
                // The command's static type picks the CreateCalendarAttachment overload that
                // exports the stored appointment.
                CreateCalendarAttachment(dbs, command, customerEmail);
                dbs.Execute();
            }
        }

        public void HandleBookingUpdated(QueueBookingUpdatedCommand command)
        {
            var notificationParameters = CreateNotificationParameters(command, "AppointmentBooking.AdministrationTeamNotification.UpdatedSubject");

            TryNotifyAdministrationTeam(command, notificationParameters);
            TryNotifyEmployee(command, notificationParameters);

            // we don't keep track of original booking organizer
            var organizer = GetAppointmentOrganizer(command);
            var languageNumber = GetLanguageNumber(organizer.UniqueId, command.CustomerEmail);

            var messageSource = new BookingMessageSource(command)
            {
                LanguageNumber = languageNumber,
                Employee = organizer
            };

            var customerEmail = CreateEmail(organizer, messageSource, command.CustomerEmail);

            using (var dbs = portal.CreateTransactionalDBScript())
            {
                customerEmail.SendEmailAtTime(dbs, DateTime.Now);
                CreateCalendarAttachment(dbs, command, customerEmail);
                dbs.Execute();
            }
        }

        /// <summary>
        /// Because the command is statically QueueBookingCancellationCommand, the
        /// CreateCalendarAttachment call below binds to the cancellation overload, which builds a
        /// CANCEL calendar file from the command's own fields.
        /// </summary>
        public void HandleBookingCancellation(QueueBookingCancellationCommand command)
        {
            var notificationParameters = CreateNotificationParameters(command, "AppointmentBooking.AdministrationTeamNotification.CancellationSubject");

            TryNotifyAdministrationTeam(command, notificationParameters);
            TryNotifyEmployee(command, notificationParameters);

            var organizer = GetAppointmentOrganizer(command);
            var languageNumber = GetLanguageNumber(organizer.UniqueId, command.CustomerEmail);
            var messageSource = new BookingMessageSource(command)
            {
                LanguageNumber = languageNumber,
                Employee = organizer
            };

            var customerEmail = CreateEmail(organizer, messageSource, command.CustomerEmail);

            using (var dbs = portal.CreateTransactionalDBScript())
            {
                customerEmail.SendEmailAtTime(dbs, DateTime.Now);
                CreateCalendarAttachment(dbs, command, customerEmail);
                dbs.Execute();
            }
        }

        /// <summary>
        /// Reminders notify no staff and attach no calendar file; they only email the customer.
        /// </summary>
        public void HandleBookingReminder(QueueBookingReminderCommand command)
        {
            var organizer = GetAppointmentOrganizer(command);
            var languageNumber = GetLanguageNumber(organizer.UniqueId, command.CustomerEmail);
            var messageSource = new BookingMessageSource(command)
            {
                LanguageNumber = languageNumber,
                Employee = organizer
            };

            var customerEmail = CreateEmail(organizer, messageSource, command.CustomerEmail);

            using (var dbs = portal.CreateTransactionalDBScript())
            {
                customerEmail.SendEmailAtTime(dbs, DateTime.Now);
                // Stamps the booking row for this appointment with the database server's current
                // time in the same script as the email, so the reminder-sent mark is executed
                // together with the email scheduling.
                dbs.AddSQL($"UPDATE terpAppointmentBookings SET AppointmentBooking_Customer_DateReminderSent = GETDATE() WHERE AppointmentBooking_Activity_ID = {command.AppointmentUniqueId.Id}");
                dbs.Execute();
            }
        }

        protected void TryNotifyAdministrationTeam(QueueBookingCommand command, NotificationParameters notificationParameters)
        {
            // Any non-null CreatedByUserId, whichever user it is, skips the service-administrator
            // notification.
            if (command.CreatedByUserId.HasValue)
            {
                // do not send notification to service administrators if
                // booking is created in Portal

                return;
            }

            notificationService.TryCreateServiceAdministratorNotification(notificationParameters);
        }

        protected void TryNotifyEmployee(QueueBookingCommand command, NotificationParameters notificationParameters)
        {
            // Comparing the nullable CreatedByUserId with EmployeeId is false when it is null, so
            // a booking with no creating user and EmployeeId 42 still notifies employee 42;
            // EmployeeId 0 is skipped as well.
            if (command.CreatedByUserId == command.EmployeeId || command.EmployeeId == 0)
            {
                // avoid sending a duplicate notification to the user having created booking (including creating one from a booking form)
                return;
            }

            notificationService.TryCreateNotification(
                new ItemUniqueId(command.EmployeeId, Employee.Id),
                notificationParameters);
        }

        protected NotificationParameters CreateNotificationParameters(QueueBookingCommand command, string subjectKey)
        {
            // Details always carry start, end and customer email whatever the subject key, and the
            // notification is tied to the booked appointment's id.
            var subject = new LocalizableMessage(subjectKey);
            var details = new LocalizableMessage("AppointmentBooking.AdministrationTeamNotification.Details");
            details.SetDateTime("start", command.StartDate);
            details.SetDateTime("end", command.EndDate);
            details.SetString("customerEmail", command.CustomerEmail);
            return new NotificationParameters(command.AppointmentUniqueId, subject, details);
        }

        protected Email CreateEmail(
            AppointmentOrganizer organizer,
            BookingMessageSource messageSource,
            string recipientEmail)
        {
            var email = portal.CreateTypedItem<Email>(Constants.Activities.Objects.Email.Guid);

            // A registry value of 0 means the sending team is not configured, and the exception
            // aborts the whole handler before anything is scheduled.
            var teamForSendingEmails = EmailCommunicationTeam.ValueId;
            if (teamForSendingEmails == 0)
            {
                throw new InvalidOperationException("Team for sending portal emails is not configured in the registry");
            }

            // The email is assigned to the organizer and the sending team, and its From address is
            // the team's address, not the organizer's.
            email.Properties["Activity_AssignedTo_Personnel_ID"].Value = organizer.UniqueId.Id;
            email.Properties["Activity_AssignedTo_Team_ID"].Value = teamForSendingEmails;
            email.Properties["Activity_From"].Value = ContainerFactory.GetItem<IEmailAddressService>().GetItemEmailAddress(teamForSendingEmails);

            // Subject and body both come from the content service, using the source's command
            // data, language and organizer.
            var messageContent = bookingMessageContentService.GetRequestContent(messageSource);

            email.Properties["Activity_Subject"].Value = messageContent.Subject;
            email.Properties["Activity_Remarks"].Value = messageContent.Body;
            email.Properties["Activity_To"].Value = recipientEmail;

            return email;
        }

        protected void CreateCalendarAttachment(DBScript dbs, QueueBookingCommand command, Email email)
        {
            // The temporary directory is named after the email GUID, so each email gets its own
            // folder under the portal temp path.
            var tempCalendarAttachmentPath = Path.Combine(portal.TempPath, email.GUID);

            try
            {
                Directory.CreateDirectory(tempCalendarAttachmentPath);

                var fileName = GetCalendarAttachmentPath(tempCalendarAttachmentPath, command.Subject);
                // Passing the appointment id lets the exporter work from the stored appointment;
                // the second argument is left null.
                calendarExporter.Export(command.AppointmentUniqueId, null, fileName);

                // The directory is deleted in the finally block before the caller executes dbs, so
                // the attachment cannot depend on reading this file at execute time.
                documentService.CreateAttachment(dbs, new ResolveID(email.UniqueId), fileName);
            }
            finally
            {
                // remove the temporary delivery directory

                try
                {
                    // Cleanup errors are swallowed so they never replace the outcome or exception
                    // of the export and attachment steps.
                    Directory.Delete(tempCalendarAttachmentPath, true);
                }
                catch
                {
                    // directory removal is failed
                    // it will be removed by the server scheduler
                }
            }
        }


        protected void CreateCalendarAttachment(DBScript dbs, QueueBookingCancellationCommand command, Email email)
        {
            var tempCalendarAttachmentPath = Path.Combine(portal.TempPath, email.GUID);
            try
            {
                Directory.CreateDirectory(tempCalendarAttachmentPath);

                var fileName = GetCalendarAttachmentPath(tempCalendarAttachmentPath, command.Subject);

                // The UID is built from the portal GUID and the appointment id rather than read
                // from a stored appointment.
                var uid = new CalendarUid(portal.GUID, command.AppointmentUniqueId.Id).ToString();

                // Unlike the other overload, this one builds the event purely from command fields
                // with the CANCEL method, so it needs no stored appointment.
                calendarExporter.Export(command.Subject,
                    command.StartDate,
                    command.EndDate,
                    command.Location,
                    uid,
                    "CANCEL",
                    fileName);

                documentService.CreateAttachment(dbs, new ResolveID(email.UniqueId), fileName);
            }
            finally
            {
                // remove the temporary delivery directory

                try
                {
                    Directory.Delete(tempCalendarAttachmentPath, true);
                }
                catch
                {
                    // directory removal is failed
                    // it will be removed by the server scheduler
                }
            }
        }

        protected AppointmentOrganizer GetAppointmentOrganizer(QueueBookingCommand command)
        {
            // The organizer's name comes from the employee item's text and its address from the
            // injected email address service; the id pairs EmployeeId with the Employee object id.
            var organizerUniqueId = new ItemUniqueId(command.EmployeeId, Employee.Id);
            return new AppointmentOrganizer(
                businessItemTextService.GetText(command.EmployeeId),
                emailAddressService.GetItemEmailAddress(organizerUniqueId),
                organizerUniqueId);
        }

        /// <summary>
        /// Resolution order: the language of the item owning the recipient address, else the sender
        /// user's language, else the portal language.
        /// </summary>
        protected int GetLanguageNumber(ItemUniqueId senderUniqueId, string recipientEmail)
        {
            var recipientUniqueId = ItemUniqueId.Empty;

            // A null or empty recipient address skips the lookup and leaves the recipient empty.
            if (!string.IsNullOrEmpty(recipientEmail))
            {
                // try to get the language from the recipient

                // This value of SQL query is bypassing the cache to prevent memory growing on the server
                var recipientItems = portal.GetTableNoCacheUpdate(
                    "SELECT EmailAddress_Item_ID, Item_BOID AS EmailAddress_Item_BOID\r\n" +
                    "FROM tbw2EmailAddresses\r\n" +
                    "JOIN tbw2Items ON Item_ID = EmailAddress_Item_ID\r\n" +
                    "WHERE EmailAddress_Address = " + BW2GlobalModule.CDBStr(recipientEmail));

                // When several items share the address, the first row returned is used.
                recipientUniqueId = recipientItems.GetTableRows()
                    .Select(r => new ItemUniqueId(Convert.ToInt64(r["EmailAddress_Item_ID"]), Convert.ToInt64(r["EmailAddress_Item_BOID"])))
                    .FirstOrDefault();
            }

            if (!recipientUniqueId.IsEmpty)
            {
                var  languageService = ContainerFactory.GetItem<ILanguageService>();
                return languageService.GetItemLanguageNumber(recipientUniqueId);
            }

            // The sender here is the organizer's employee id, passed on as a user id.
            if (!senderUniqueId.IsEmpty)
            {
                // if the recipient cannot be resolved from its email, then try the sender

                return portal.TryGetUserLanguageNumber(senderUniqueId.Id);
            }

            return portal.TryGetPortalLanguageNumber();
        }

        private string GetCalendarAttachmentPath(string path, string subject)
        {
            // The limit applies to the full path, directory and .ics extension included, so the
            // whole path is capped at 259 characters.
            var maxPathLength = 260 - 1; // reserve one symbol for the trailing "\" in the path

            // The subject is turned into a valid file name first, so the length check measures the
            // cleaned subject.
            var subjectWithValidFileName = subject.ValidateFileName();
            var filename = Path.Combine(path, $"{subjectWithValidFileName}.ics");

            // For a 300-character path, cutLength is 41, TruncateTo is asked for the subject
            // length minus 41, and the rebuilt path comes back to 259.
            if (filename.Length > maxPathLength)
            {
                // max path length exceeded

                var cutLength = filename.Length - maxPathLength;
                var newFileName = subjectWithValidFileName.TruncateTo(subjectWithValidFileName.Length - cutLength, false);

                filename = Path.Combine(path, $"{newFileName}.ics");
            }

            return filename;
        }
    }
}
