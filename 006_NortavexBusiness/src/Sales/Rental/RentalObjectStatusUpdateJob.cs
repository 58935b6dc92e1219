using System;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Attributes;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.Cache;
using OblaTec.BW2Browser.Configuration;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.DataTypes;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Logging;
using OblaTec.BW2Browser.Server;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Enums;
using Nortavex;
using Nortavex.Business;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.CustomerServices.Dimensions;
using Nortavex.Business.CustomerServices;
using Nortavex.Business.CustomerServices.ArticleCheque;
using Nortavex.Business.CustomerServices.Courier;
using Nortavex.Business.CustomerServices.Doorman;
using Nortavex.Business.CustomerServices.Electronics;
using Nortavex.Business.CustomerServices.FixedPrice;
using Nortavex.Business.CustomerServices.Forms;
using Nortavex.Business.CustomerServices.Jobs;
using Nortavex.Business.CustomerServices.Magnetic;
using Nortavex.Business.CustomerServices.Rental;
using Nortavex.Business.CustomerServices.Reporting;
using Nortavex.Business.CustomerServices.Sales;
using Nortavex.Business.CustomerServices.Service;
using Nortavex.Business.CustomerServices.Services.Tasks;
using Nortavex.Business.CustomerServices.Writeoff;
using Nortavex.Business.CustomerWeb.PostalPackage.PickupPoint;
using Nortavex.Extensions;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Shared.Windows.BW2Browser;

namespace Nortavex.Business.Sales.Rental
{
    /// <summary>
    /// Scheduled job that sets rental object statuses when pauses start or end.
    /// </summary>
    public class RentalObjectStatusUpdateJob : JobCommandBase
    {
        private static readonly TraceSource ts = new TraceSource("Business.CustomerService");

        public override void OnExecute()
        {
            base.OnExecute();

            // The -1 values leave the progress counters unset.
            UpdateJob("Checking rental object statuses...", -1, -1, -1, -1, JobNotificationIcon.ID.OK);
            try
            {
                ContainerFactory.GetItem<IRentalObjectStatusUpdater>().UpdateStatus();
                // The job is rescheduled after both success and failure, so one bad run does not
                // stop later checks. Only cancellation ends the chain.
                Reschedule();
            }
            catch (BW2JobCancelledException)
            {
                ts.Information("Job has been cancelled.", this);
                Status = JobCommandBase.ResultCode.Interrupted;
            }
            catch (Exception ex)
            {
                ts.Error(ex, "Error checking rental object statuses.");
                var msg = "Error checking rental object statuses: " + ex.Message;
                UpdateJob(msg, -1, -1, -1, -1, JobNotificationIcon.ID.Error);
                Reschedule();
            }
        }

        /// <summary>
        /// Uses the configured schedule. Without one, the job runs again one day later.
        /// </summary>
        private void Reschedule()
        {
            RescheduleByConfiguration();
            if (!IsRescheduled)
                RescheduleFromNow = TimeSpan.FromDays(1);
        }
    }

}
