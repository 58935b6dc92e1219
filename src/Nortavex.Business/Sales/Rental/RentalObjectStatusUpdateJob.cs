/*
 * Scheduled job that updates rental object statuses. It posts a progress message, resolves
 * IRentalObjectStatusUpdater from the container, runs it, and schedules its next run. A cancelled
 * run is logged and marked Interrupted without rescheduling. Any other error is traced and shown
 * in the job notification, and the job is still rescheduled.
 */
using System;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.Cache;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BusinessSuite;
using Nortavex;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.CustomerServices.Dimensions;
using Nortavex.Business.CustomerServices;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Sales.Rental
{
    public class RentalObjectStatusUpdateJob : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Business.CustomerService");

        public override void OnExecute()
        {
            base.OnExecute();

            UpdateJob("Checking rental object statuses...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
            try
            {
                ContainerFactory.GetItem<IRentalObjectStatusUpdater>().UpdateStatus();
                // Reached only if UpdateStatus returns without throwing.
                Reschedule();
            }
            catch (BW2JobCancelledException)
            {
                ts.Information("Job has been cancelled.", this);
                // A cancelled job is not rescheduled.
                Status = JobCommandBase.ResultCode.Interrupted;
            }
            catch (Exception ex)
            {
                ts.Error(ex, "Error checking rental object statuses.");
                var msg = "Error checking rental object statuses: " + ex.Message;
                UpdateJob(msg, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                // Rescheduling after a failure means one failed run does not stop future runs.
                Reschedule();
            }
        }

        private void Reschedule()
        {
            // The configured schedule takes precedence. Only when it does not reschedule is the
            // next run set to one day from now.
            RescheduleByConfiguration();
            if (!IsRescheduled)
                RescheduleFromNow = TimeSpan.FromDays(1);
        }
    }

}
