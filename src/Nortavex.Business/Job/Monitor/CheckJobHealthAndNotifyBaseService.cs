/*
 * Template for job health checks. A subclass supplies a query returning processor job ids, plus a
 * subject and text for the notification. Execute runs the query, and any returned id makes the
 * check fail. In that case the job names are traced as critical, and one system administrator
 * notification is created with the subclass's localized texts.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using static Nortavex.Business.Constants.Common.Dimensions;

namespace Nortavex.Business.Job.Monitor
{
    public abstract class CheckJobHealthAndNotifyBaseService : IPortalHealthMonitoringService
    {
        /// <summary>
        /// Caps the job names a subclass puts into the notification text; the trace message lists
        /// every name.
        /// </summary>
        protected int MaxJobNamesInNotification => 5;

        private readonly Portal portal;
        public abstract string GetValidateSql();
        public abstract LocalizableMessage GetLocalizableNotifyText(List<string> jobNames);
        public abstract LocalizableMessage GetLocalizableSubject();

        private readonly INotificationService notificationService = ContainerFactory.GetItem<INotificationService>();

        private static readonly System.Diagnostics.TraceSource trace = new System.Diagnostics.TraceSource("Portal.Service.JobEngine");


        public CheckJobHealthAndNotifyBaseService(Portal portal)
        {
            this.portal = portal;
        }

        public bool Execute()
        {
            var invalidJobs = GetInvalidJobIds();

            if (invalidJobs.Count > 0)
            {
                NotifyAboutFailedJobs(invalidJobs);
                return false;
            }
            return true;
        }

        private void NotifyAboutFailedJobs(List<long> invalidJobs)
        {
            // Ids become display names through the portal cache, in the order the query returned
            // them.
            var jobNames = invalidJobs.Select(id => portal.Cache.GetItemTextMedium(id)).ToList();

            trace.TraceEvent(System.Diagnostics.TraceEventType.Critical, 1000, $"Health check [{GetType()}] failed. Invalid jobs: [{string.Join("], [", jobNames)}]");

            var subject = GetLocalizableSubject();
            var text = GetLocalizableNotifyText(jobNames);

            // The notification is not tied to an item, so an empty unique id is passed, and the
            // method name goes in as the last argument.
            notificationService.TryCreateSystemAdministratorNotification(
                new NotificationParameters(ItemUniqueId.Empty, subject, text, UserNotificationTypeInvalidJobs.Id, nameof(NotifyAboutFailedJobs)));
        }

        List<long> GetInvalidJobIds()
        {
            // The column name is fixed here, so every subclass query must return
            // JobEngineEntry_ProcessorJob_ID.
            return portal.GetTableNoCacheUpdate(GetValidateSql()).GetTableRows()
                .Select(c => c.AsInt64("JobEngineEntry_ProcessorJob_ID")).ToList();
        }
    }
}
