/*
 * Works through queued phone call events. It loads every pending event, asks a policy provider
 * which policies apply to them, and runs each policy in its own database transaction. The events
 * that a policy handled are deleted in that same transaction. After a successful pass the job is
 * rescheduled from configuration, or one minute from now if configuration set no time. Errors and
 * cancellation are reported but do not reschedule.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.CRM.Activity.Phone;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Job.Activity
{
    public class PhoneCallQueueProcessingJobCommand : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Client.Tapi");

        public override void OnExecute()
        {
            base.OnExecute();
            // The progress message is posted before the try block, so it appears even if
            // processing fails at once.
            this.UpdateJob("Phone call queue processing...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);

            try
            {
                this.ProcessQueue();
                this.UpdateJob("Phone call queue processed.", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
                // Rescheduling happens only on success, because neither catch block below calls
                // Reschedule.
                this.Reschedule();
            }
            catch (BW2CancelledException)
            {
                this.Portal.Trace.Log("Job has been cancelled.", this);
                this.Status = ResultCode.Interrupted;
            }
            catch (Exception exception)
            {
                ts.Error1(exception, "Error on phone call queue processing.");
                var errorMessage = "Error on phone call queue processing: \"" + exception.Message + "\"";
                this.UpdateJob(errorMessage, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
            }
        }

        private void Reschedule()
        {
            // The configured schedule takes priority. The one-minute fallback applies only when
            // configuration leaves the job unscheduled.
            base.RescheduleByConfiguration();

            if (!base.IsRescheduled)
            {
                base.RescheduleFromNow = TimeSpan.FromMinutes(1);
            }
        }

        private void ProcessQueue()
        {
            var repo = ContainerFactory.GetItem<IPhoneCallEventsRepository>();
            IEnumerable<PhoneCallEvent> events = repo.LoadEvents();

            // The provider receives the full event set and decides how events map to policies.
            // Each policy reports through GetAllRelatedEvents which events it consumed.
            foreach (IPhoneCallTaskPolicy policy in ContainerFactory.GetItem<IPhoneCallTaskPolicyProvider>().GetPolicies(events))
            {
                // A separate script per policy means an exception in one policy stops the loop,
                // while policies that ran before it stay committed.
                using (var dbs = base.Portal.CreateDBScript())
                {
                    dbs.AddBeginTransaction();
                    dbs.AddCommitAllTransactionsOnExecute();
                    policy.Execute(dbs);
                    // Deleting the consumed events in the same script as the policy's own writes
                    // commits both together, so an event is removed only if its policy's work is
                    // saved.
                    repo.DeleteEvents(dbs, policy.GetAllRelatedEvents().Select(x => x.EventId));
                    dbs.Execute();
                }
            }
        }
    }
}
