/*
 * Finds outbox emails that are not in the recycle bin and have waited more than a day to be sent.
 * If none are found, the check passes. Otherwise it logs the count and the earliest and latest
 * pending dates as trace event 1051, tries to mark each mail as failed, and notifies the assigned
 * team or employee. Each mail is reopened and written through its own transactional DB script. The
 * check returns false whether or not the marking succeeds.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Activity;
using static Nortavex.Business.Constants;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckOutboxMailsService : IPortalHealthMonitoringService
    {
        /// <summary>
        /// The query negates this value, so DATEADD(MINUTE, -1440, GETDATE()) selects mails pending
        /// since before that cutoff in database time.
        /// </summary>
        private const int UnsentEmailValidationTimeoutMinutes = 24 * 60; // One day

        private readonly Portal portal;
        private readonly TraceSource trace = new TraceSource("Portal.Service");

        public CheckOutboxMailsService(Portal portal)
        {
            this.portal = portal;
        }

        public bool Execute()
        {
            string query =
$@"SELECT Activity_ID, Activity_DatePendingSend
FROM terpActivities
WHERE Activity_Icon_Dimension_ID = {Constants.Activities.Dimensions.EmailIconOutbox.Id}
AND Activity_RecycleBin = 0
AND Activity_DatePendingSend < DATEADD(MINUTE, {UnsentEmailValidationTimeoutMinutes * (-1)}, GETDATE())
";
            Table result = portal.GetTableNoCacheUpdate(query);
            int resultsNumber = result.RowCount;
            if (resultsNumber == 0)
            {
                return true;
            }

            // Pairs each row's id with its pending date, so one array feeds both the date range in
            // the trace and the ids to mark.
            var ids = result.GetTableRows().Select(c => (Id: c.AsInt64("Activity_ID"), PendingSendDate: c.AsDateTime("Activity_DatePendingSend"))).ToArray();
            var minDate = ids.Select(c => c.PendingSendDate).Min();
            var maxDate = ids.Select(c => c.PendingSendDate).Max();

            trace.TraceEvent(TraceEventType.Error, 1051, $"{resultsNumber} mails to be sent are queued for longer than {UnsentEmailValidationTimeoutMinutes} minutes. Earliest pending send date {minDate:g}, latest  {maxDate:g}");

            TryMarkUnsentEmailsWithError(ids.Select(c => c.Id));

            return false;
        }

        /// <summary>
        /// Reopens each mail and checks its icon dimension again, so a mail that left the outbox
        /// after the query ran is skipped. The inner try has no catch: the first exception ends the
        /// whole loop at the outer catch, remaining ids are not processed, and only a trace entry
        /// with id 10 records it.
        /// </summary>
        private void TryMarkUnsentEmailsWithError(IEnumerable<long> ids)
        {
            try
            {
                Email mail = null;

                foreach (long id in ids)
                {
                    try
                    {
                        mail = (Email) portal.OpenItem(id, BusinessItem.OpenStyle.Normal);
                        if (mail.Properties["Activity_Icon_Dimension_ID"].ValueAsInt64 ==
                            Constants.Activities.Dimensions.EmailIconOutbox.Id)
                        {
                            // Marking the mail, creating the notification and saving it are all
                            // collected in one transactional script, and Execute applies them
                            // together.
                            using (DBScript dbs = portal.CreateTransactionalDBScript())
                            {
                                mail.MarkAsSentError();

                                var teamId = mail.Properties["Activity_AssignedTo_Team_ID"].ValueAsInt64;
                                var userId = mail.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64;
                                string subject = mail.Properties["Activity_Subject"].ValueAsString;
                                long privateDimensionId = mail.Properties["Activity_Private_Dimension_ID"].ValueAsInt64;

                                NotifyOnEmailNotSent(dbs, mail.UniqueId, subject, teamId, userId, privateDimensionId);
                                mail.SaveAndCloseToDBScript(dbs, false);
                                dbs.Execute();
                            }
                        }
                    }
                    finally
                    {
                         // Runs even when the mail was no longer in the outbox or the save threw,
                         // so each opened item gets closed.
                         BusinessItem.CloseItemIfOpen(mail);
                    }
                }
            }
            catch (Exception)
            {
                trace.TraceEvent(TraceEventType.Error, 10, "Failed to mark unsent emails with error status");
            }
        }

        /// <summary>
        /// Builds a localizable subject containing the mail's subject and a message stamped with
        /// local DateTime.Now. It then asks the notification service from the container to add the
        /// notification to the caller's script, so the notification is written together with the
        /// mail's save.
        /// </summary>
        public void NotifyOnEmailNotSent(DBScript dbs, ItemUniqueId emailId, string emailSubject, long teamId, long userId, long privateDimensionId)
        {
            var subject = new LocalizableMessage("MonitoringJob.EmailSendError.Subject", "The mail cannot be sent: [{subject}]");
            subject.SetString("subject", emailSubject);

            var message = new LocalizableMessage("MonitoringJob.EmailSendError", "The mail has not been sent. Excluded at [{date:yyyy-MM-dd HH:mm:ss}].");
            message.SetDateTime("date", DateTime.Now);

            var notificationService= ContainerFactory.GetItem<INotificationService>();
            NotificationParameters info = new NotificationParameters(emailId, subject, message, privateDimensionId);


            // A nonzero team takes precedence; for example, teamId 0 with userId 42 targets
            // employee 42, while teamId 7 targets team 7 regardless of the user.
            ItemUniqueId receiver = teamId != 0 ? new ItemUniqueId(teamId, Organization.Objects.Team.Id) : new ItemUniqueId(userId, Organization.Objects.Employee.Id);

            notificationService.TryCreateNotification(dbs, receiver, info);
        }
    }

}
