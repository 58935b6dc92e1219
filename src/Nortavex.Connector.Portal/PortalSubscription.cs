/*
 * Collects created and updated portal activities per user so that a poller can fetch them. The
 * portal's ItemCreated and ItemUpdated events add the ids of appointment, email, calendar email,
 * task and telephone call items to a raw list under a lock. GetEvents resolves that list to
 * assigned users with one SQL query, at most once every five seconds, then returns and clears the
 * calling user's ids. Dispose detaches the event handlers, so a subscription keeps receiving
 * events until it is disposed.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using static Nortavex.Business.Constants.Activities.Objects;
using static Nortavex.Business.Constants.Common;

namespace Nortavex.Connector.Portal
{
    public class PortalSubscription : IDisposable
    {
        private static readonly TraceSource Trace = new TraceSource("Connectivity.Export");

        private readonly List<long> activityBoids;
        /// <summary>
        /// Resolved activity ids keyed by assigned user id; filled by ProcessRawActivityIds and
        /// drained by GetEvents.
        /// </summary>
        private readonly Dictionary<long, List<long>> userActivities;

        private readonly OblaTec.BW2Browser.Portal portal;
        /// <summary>
        /// Ids from the item events that are waiting to be resolved. Both event handlers and
        /// ProcessRawActivityIds touch it only inside lock(this).
        /// </summary>
        private readonly List<long> rawActivityIds;
        /// <summary>
        /// Time of the last resolution attempt. MinValue lets the first GetEvents call resolve at
        /// once.
        /// </summary>
        private DateTime lastProcessing;

        public PortalSubscription(OblaTec.BW2Browser.Portal portal)
        {
            this.userActivities = new Dictionary<long, List<long>>();

            this.activityBoids = new List<long>
            {
                Appointment.Id,
                Email.Id,
                CalendarEmail.Id,
                Task.Id,
                TelephoneCall.Id
            };

            this.rawActivityIds = new List<long>();
            this.portal = portal;

            portal.Application.ItemCreated += this.OnApplicationItemCreated;
            portal.Application.ItemUpdated += this.OnApplicationItemUpdated;
            this.lastProcessing = DateTime.MinValue;
        }

        public void Dispose()
        {
            if (portal != null && portal.Application != null)
            {
                portal.Application.ItemCreated -= this.OnApplicationItemCreated;
                portal.Application.ItemUpdated -= this.OnApplicationItemUpdated;
            }
        }

        public IEnumerable<long> GetEvents(long userId, long connectorSettingsId)
        {
            // Resolution runs before reading, so ids resolved in this call are included in the
            // result.
            this.ProcessRawActivityIds();

            if (!this.userActivities.ContainsKey(userId))
            { 
                // A user with nothing recorded gets an empty array.
                return new long[0];
            }

            var result = this.userActivities[userId].ToArray();
            // The list is cleared after copying, so each recorded id is returned once. An activity
            // updated again is recorded and returned again.
            this.userActivities[userId].Clear();

            return result;
        }

        private void AddUserEvent(long id, long userId)
        {
            if (!this.userActivities.ContainsKey(userId))
            {
                this.userActivities.Add(userId, new List<long>());
            }

            this.userActivities[userId].Add(id);
        }

        private void OnApplicationItemCreated(long itemId, BusinessObjectInfo boi)
        {
            if (this.activityBoids.Contains(boi.ID))
            {
                Trace.TraceEvent(TraceEventType.Verbose, 1, "Portal item created event registered in subscription");
                lock (this)
                {
                    this.rawActivityIds.Add(itemId);
                }
            }
        }

        private void OnApplicationItemUpdated(long itemId, BusinessObjectInfo boi)
        {
            if (this.activityBoids.Contains(boi.ID))
            {
                Trace.TraceEvent(TraceEventType.Verbose, 1, "Portal item updated event registered in subscription");
                lock (this)
                {
                    this.rawActivityIds.Add(itemId);
                }
            }
        }

        private void ProcessRawActivityIds()
        {
            // Throttles resolution: a call within five seconds of the last one returns at once and
            // leaves the raw ids queued for a later call.
            if (this.lastProcessing > DateTime.Now.AddSeconds(-5))
            {
                return;
            }

            // The timestamp is set before the lock and query, so the five-second wait starts
            // whether or not anything was queued.
            this.lastProcessing = DateTime.Now;

            StringBuilder sql = null;

            lock (this)
            {
                if (this.rawActivityIds.Count > 0)
                {
                    Trace.TraceEvent(TraceEventType.Verbose, 1, "Resolving {0} raw activity ids to user events...", this.rawActivityIds.Count);
                    // The IN list starts with 0 and each id is appended after a comma, so ids 7
                    // and 9 give IN (0,7,9).
                    sql = new StringBuilder("SELECT Activity_ID, Activity_AssignedTo_Personnel_ID FROM terpActivities WHERE Activity_ID IN (0");
                    foreach (var id in this.rawActivityIds)
                    {
                        sql.Append(',').Append(id);
                    }

                    // Only activities whose assigned personnel has an active connector user row
                    // are returned.
                    sql.Append(") AND EXISTS (SELECT 1 FROM terpExternalConnectorsUsers WHERE ExternalConnectorUser_User_ID = Activity_AssignedTo_Personnel_ID AND ExternalConnectorUser_Active = 1)");
                    // The raw list is emptied while still locked, so ids that arrive while the
                    // query runs are kept for the next round.
                    this.rawActivityIds.Clear();
                }
            }

            if (sql == null)
            {
                return;
            }

            // The query runs outside the lock, so the event handlers can keep adding ids while it
            // runs.
            var result = this.portal.GetTableNoCacheUpdate(sql.ToString());
            Trace.TraceEvent(TraceEventType.Verbose, 1, "Found {0} user events...", result.RowCount);
            for (var r = 0; r < result.RowCount; r++)
            {
                var activityId = Convert.ToInt64(result.GetValue(r, 0));
                
                var userId = Convert.ToInt64(result.GetValue(r, 1));                
                // Each row files its activity id under that row's assigned user id. An id listed
                // twice in the raw list still yields one row, since IN matches it once.
                this.AddUserEvent(activityId, userId);
            }
        }
    }
}
