/*
 * Throttles error notifications per email account in memory. A check reports "suspended" within 15
 * minutes of the account's last successful sync, or within 3 hours of the last notification it
 * allowed; otherwise it records the current time as a new notification and allows it. Both maps
 * are concurrent dictionaries, so one instance can be called from several threads.
 */
using System;
using System.Collections.Concurrent;

namespace Nortavex.Connector.Portal
{
    public class PortalUserNotificationSuspension
    {
        private const int UserNotificationSuspendTimeInHours = 3;
        private const int SuppressNotificationsAfterSuccessfulSyncForMinutes = 15;

        private readonly ConcurrentDictionary<long, DateTime> errorNotificationDates;
        private readonly ConcurrentDictionary<long, DateTime> successfulSyncDates;

        public PortalUserNotificationSuspension()
        {
            errorNotificationDates = new ConcurrentDictionary<long, DateTime>();
            successfulSyncDates = new ConcurrentDictionary<long, DateTime>();
        }

        /// <summary>
        /// This is not a pure query, because a false answer starts a new window. For example, after
        /// a notification allowed at 09:00, calls return true until 12:00, and a call at 12:01
        /// returns false and restarts the window.
        /// </summary>
        public bool IsNotificationSuspended(long emailAccountId)
        {
            // A recent successful sync suppresses notifications without touching the error window.
            // All times are local DateTime.Now.
            if (successfulSyncDates.TryGetValue(emailAccountId, out var successfulSyncDate)
                && successfulSyncDate.AddMinutes(SuppressNotificationsAfterSuccessfulSyncForMinutes) > DateTime.Now)
            {
                return true;
            }

            if (errorNotificationDates.TryGetValue(emailAccountId, out var errorNotificationDateTime)
                && errorNotificationDateTime.AddHours(UserNotificationSuspendTimeInHours) > DateTime.Now)
            {
                return true;
            }

            errorNotificationDates.AddOrUpdate(emailAccountId, DateTime.Now, (key, oldValue) => DateTime.Now);
            return false;
        }

        public void UpdateSuccessfulSyncDate(long emailAccountId)
        {
            successfulSyncDates.AddOrUpdate(emailAccountId, DateTime.Now, (key, oldValue) => DateTime.Now);
        }
    }
}
