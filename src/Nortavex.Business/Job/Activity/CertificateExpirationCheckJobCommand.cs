/*
 * Checks email account certificates once per run and, when any are close to expiry or past it,
 * sends one notification to the system administrators. OnExecute lists the affected addresses and
 * passes them as a comma-separated string to NotifyOnExpiringEmailCertificates. After a completed
 * run or an error it reschedules the job at the default interval. Cancellation only marks the job
 * interrupted and does not reschedule it.
 */
using System;
using System.Linq;
using System.Data;
using System.Diagnostics;

using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BW2Browser.Database;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Connectivity;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.Activity
{
    public class CertificateExpirationCheckJobCommand : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Portal.Service.JobEngine");

        public override void OnExecute()
        {
            base.OnExecute();
            
            try
            {
                // Subtracting 20 days from the expiry and comparing with now selects certificates
                // that expire within 20 days or have already expired. For example, an expiry 10
                // days ahead becomes 10 days ago, which is before now, so the row is included. A
                // NULL expiry makes the comparison unknown, so that row is left out.
                var sql = "SELECT EmailAccount_Email FROM terpEmailAccounts WHERE DATEADD(day, -20, EmailAccount_Certificate_ValidUntil) < GETDATE()";

                var rows = this.Portal.GetTable(sql).GetTableRows().ToList();

                // With no matching rows no notification is sent, but the job still finishes and
                // reschedules.
                if (rows.Any())
                {
                    // Every affected account ends up in one message, for example "a, b" for two
                    // rows.
                    var emails = string.Join(", ", rows.Select(r => r.AsString("EmailAccount_Email")));
                    NotifyOnExpiringEmailCertificates(emails);
                }
                
                this.UpdateJob("Finished", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                this.RescheduleFromNow = GetDefaultRescheduleTime();
                this.Status = JobCommandBase.ResultCode.Completed;
            }
            catch (BW2JobCancelledException)
            {
                this.Status = JobCommandBase.ResultCode.Interrupted;
            }
            catch (Exception exception)
            {
                // Errors are logged and reported on the job, and the job is still rescheduled
                // below so the check runs again.
                ts.Error1(exception, "Error on email certificate validity check");
                var errorMessage = "Error on email certificate validity check: [" + exception.Message + "]";
                this.UpdateJob(errorMessage, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                this.RescheduleFromNow = GetDefaultRescheduleTime();
            }
        }

        private void NotifyOnExpiringEmailCertificates(string privateCertificateEmails)
        {
            var subject = new LocalizableMessage("ExpiringEmailCertificatesSubject", "Some email certificates will expire soon!");
            // The default text holds a {privateCertificateEmails} placeholder, which SetString on
            // the next line fills with the joined addresses.
            var details = new LocalizableMessage("ExpiringEmailCertificatesDetails", "Private email certificates will expire soon (or already expired): [{privateCertificateEmails}]");
            details.SetString("privateCertificateEmails", privateCertificateEmails);
            // The empty item id means the notification is tied to no particular item.
            var par = new NotificationParameters(Nortavex.ObjectModel.ItemUniqueId.Empty, subject, details);
            var service = Nortavex.ContainerFactory.GetItem<INotificationService>();
            // The result of the Try call is ignored, so a notification that cannot be created does
            // not fail the job.
            service.TryCreateSystemAdministratorNotification(par);
        }

    }
}
