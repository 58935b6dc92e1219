/*
 * Describes counter queries and decides, for each item event, whether that counter must be
 * recounted. The base class checks that the event's item type is in the counted set,
 * ActivityCountInfo adds checks that read the new and the Original_ field values, and each
 * subclass joins the type check with its user, team, public and status checks. Because equality
 * and hashing use the SQL text alone, two descriptors with the same query collapse to one entry in
 * a set or dictionary, whatever their subclass.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Utils;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// Describes a counter query and which item types trigger a recount; equality and hashing use
    /// the SQL text only.
    /// </summary>
    public class BusinessItemCountInfo
    {
        /// <summary>
        /// Filled once in the constructor, so duplicate type ids in the input collapse and each
        /// event check is a single Contains lookup.
        /// </summary>
        protected readonly HashSet<long> itemBoids;

        public BusinessItemCountInfo(string sql, IEnumerable<long> boids)
        {
            if (sql.IsEmpty())
            {
                // The constructor rejects empty SQL, so SQL is never null and Equals and
                // GetHashCode can rely on it.
                throw new ArgumentNullException(nameof(sql));
            }

            this.SQL = sql;
            // The ids are copied into a new set, so later changes to the caller's collection do
            // not change which events are handled.
            this.itemBoids = new HashSet<long>(boids);
        }

        public string SQL { get; }

        public override bool Equals(object obj)
        {
            // A non-BusinessItemCountInfo argument becomes null through "as", so the result is
            // false; the string comparison is ordinal and case-sensitive, and an
            // EmailInboxCountInfo and an EmailDraftsCountInfo built with the same SQL compare
            // equal.
            return this.SQL.Equals((obj as BusinessItemCountInfo)?.SQL);
        }

        public override int GetHashCode()
        {
            return this.SQL.GetHashCode();
        }

        /// <summary>
        /// The base filter only checks whether the event's item type belongs to the counted types.
        /// </summary>
        public virtual bool DoesHandleItemEvent(ItemEventArgs e)
        {
            // Every subclass calls this first, so an event of an uncounted type is rejected before
            // any field is read.
            return this.itemBoids.Contains(e.ItemId.Boid);
        }
    }

    /// <summary>
    /// Each check reads the new and the Original_ value so that an item moving into or out of a
    /// mailbox triggers a recount; a missing field counts as a match.
    /// </summary>
    public class ActivityCountInfo : BusinessItemCountInfo
    {
        protected readonly long currentUserId;
        /// <summary>
        /// Used only by the team checks; the single-user counters pass an empty set, so no team id
        /// ever matches for them.
        /// </summary>
        protected readonly HashSet<long> currentUserTeamIds;

        public ActivityCountInfo(string sql, IEnumerable<long> boids, long userId, IEnumerable<long> teamIds) : base(sql, boids)
        {
            currentUserId = userId;
            currentUserTeamIds = new HashSet<long>(teamIds);
        }

        protected bool IsAssignedToUser(ItemEventArgs e)
        {
            long assignedToPersonnelId = 0;
            if(!e.TryGetValueAsInt64("Activity_AssignedTo_Personnel_ID", ref assignedToPersonnelId))
            {
                return true;
            }

            long originalAssignedToPersonnelId = 0;
            // When the original field is absent, the original value stays 0, so only the new value
            // decides unless currentUserId is itself 0.
            e.TryGetValueAsInt64("Original_Activity_AssignedTo_Personnel_ID", ref originalAssignedToPersonnelId);

            // Example: an item reassigned from user 7 to user 9 matches for user 7 through the
            // original value, so user 7's counter drops the item, and matches for user 9 through
            // the new value.
            return assignedToPersonnelId == currentUserId || originalAssignedToPersonnelId == currentUserId;
        }

        protected bool IsPublic(ItemEventArgs e)
        {
            long privatePersonnelId = 0;
            if (!e.TryGetValueAsInt64("Activity_Private_Dimension_ID", ref privatePersonnelId))
            {
                return true;
            }

            long originalPrivatePersonnelId = 0;
            e.TryGetValueAsInt64("Original_Activity_Private_Dimension_ID", ref originalPrivatePersonnelId);

            // True if the item is public before or after the change, so making an item private
            // still triggers a recount.
            return privatePersonnelId == Constants.Common.Dimensions.SecurityPublic.Id
                || originalPrivatePersonnelId == Constants.Common.Dimensions.SecurityPublic.Id;
        }

        protected bool IsAssignedFromUser(ItemEventArgs e)
        {
            long assignedFromPersonnelId = 0;
            if (!e.TryGetValueAsInt64("Activity_AssignedFrom_Personnel_ID", ref assignedFromPersonnelId))
            {
                return true;
            }

            long originalAssignedFromPersonnelId = 0;
            e.TryGetValueAsInt64("Original_Activity_AssignedFrom_Personnel_ID", ref originalAssignedFromPersonnelId);

            return assignedFromPersonnelId == currentUserId || originalAssignedFromPersonnelId == currentUserId;
        }

        protected bool IsAssignedToUserTeam(ItemEventArgs e)
        {
            long assignedToTeamId = 0;
            if (!e.TryGetValueAsInt64("Activity_AssignedTo_Team_ID", ref assignedToTeamId))
            {
                return true;
            }

            long originalAssignedToTeamId = 0;
            e.TryGetValueAsInt64("Original_Activity_AssignedTo_Team_ID", ref originalAssignedToTeamId);

            // A missing original value leaves 0, which matches only if the user's team set
            // contains 0.
            return currentUserTeamIds.Contains(assignedToTeamId) || currentUserTeamIds.Contains(originalAssignedToTeamId);
        }

        protected bool IsAssignedToAnyTeam(ItemEventArgs e)
        {
            long assignedToTeamId = 0;
            if (!e.TryGetValueAsInt64("Activity_AssignedTo_Team_ID", ref assignedToTeamId))
            {
                return true;
            }

            long originalAssignedToTeamId = 0;
            e.TryGetValueAsInt64("Original_Activity_AssignedTo_Team_ID", ref originalAssignedToTeamId);

            // Team id 0 means no team.
            return assignedToTeamId != 0 || originalAssignedToTeamId != 0;
        }

        protected bool HasStatus(ItemEventArgs e, params long[] statusIds)
        {
            long statusId = 0;
            if (!e.TryGetValueAsInt64("Activity_Status_Dimension_ID", ref statusId))
            {
                return true;
            }

            long originalStatusId = 0;
            e.TryGetValueAsInt64("Original_Activity_Status_Dimension_ID", ref originalStatusId);

            // With no status ids this is false whenever the status field exists. Example: a change
            // from the inbox status to the draft status matches the inbox counters through the
            // original value and the drafts counters through the new value.
            return statusIds.Any(x => x == statusId || x == originalStatusId);
        }
    }

    /// <summary>
    /// Non-spam emails assigned to the user, with inbox or inbox-completed status.
    /// </summary>
    public class EmailInboxCountInfo : ActivityCountInfo
    {
        public EmailInboxCountInfo(string sql, long userId) : base(sql, Constants.Activities.Groups.NonSpamEmails.MemberIds, userId, Array.Empty<long>())
        {
        }

        public override bool DoesHandleItemEvent(ItemEventArgs e)
        {
            if (!base.DoesHandleItemEvent(e))
            {
                return false;
            }

            // Both the assignment check and the status check must pass; the base type check has
            // already rejected other item types.
            return IsAssignedToUser(e) &&
                HasStatus(e, Constants.Activities.Dimensions.EmailStatusInbox.Id, Constants.Activities.Dimensions.EmailStatusInboxCompleted.Id);
        }
    }

    /// <summary>
    /// Team inbox: emails for the user's teams, or for any team when public.
    /// </summary>
    public class TeamEmailInboxCountInfo : ActivityCountInfo
    {
        public TeamEmailInboxCountInfo(string sql, long userId, IEnumerable<long> teamIds) : base(sql, Constants.Activities.Groups.NonSpamEmails.MemberIds, userId, teamIds)
        {
        }

        public override bool DoesHandleItemEvent(ItemEventArgs e)
        {
            if (!base.DoesHandleItemEvent(e))
            {
                return false;
            }

            // The parentheses make the team condition a unit: the user's own team, or any team on
            // a public item, and in both cases the status must also be inbox or inbox completed.
            return (IsAssignedToUserTeam(e) || (IsAssignedToAnyTeam(e) && IsPublic(e))) &&
                HasStatus(e, Constants.Activities.Dimensions.EmailStatusInbox.Id, Constants.Activities.Dimensions.EmailStatusInboxCompleted.Id);
        }
    }

    /// <summary>
    /// Counts drafts of non-spam emails: the item must be assigned to the user, before or after the
    /// change, and carry the draft status.
    /// </summary>
    public class EmailDraftsCountInfo : ActivityCountInfo
    {
        public EmailDraftsCountInfo(string sql, long userId) : base(sql, Constants.Activities.Groups.NonSpamEmails.MemberIds, userId, Array.Empty<long>())
        {
        }

        public override bool DoesHandleItemEvent(ItemEventArgs e)
        {
            if (!base.DoesHandleItemEvent(e))
            {
                return false;
            }

            return IsAssignedToUser(e)
                && HasStatus(e, Constants.Activities.Dimensions.EmailStatusDraft.Id);
        }
    }

    /// <summary>
    /// Team drafts use the same team-or-public rule as the team inbox, but match only the draft
    /// status.
    /// </summary>
    public class TeamEmailDraftsCountInfo : ActivityCountInfo
    {
        public TeamEmailDraftsCountInfo(string sql, long userId, IEnumerable<long> teamIds) : base(sql, Constants.Activities.Groups.NonSpamEmails.MemberIds, userId, teamIds)
        {
        }

        public override bool DoesHandleItemEvent(ItemEventArgs e)
        {
            if (!base.DoesHandleItemEvent(e))
            {
                return false;
            }

            return (IsAssignedToUserTeam(e) || (IsAssignedToAnyTeam(e) && IsPublic(e)))
                && HasStatus(e, Constants.Activities.Dimensions.EmailStatusDraft.Id);
        }
    }

    /// <summary>
    /// Spam counts only the spam email type, using the inbox statuses.
    /// </summary>
    public class EmailSpamCountInfo : ActivityCountInfo
    {
        /// <summary>
        /// The counted type set holds only the spam email type, so the base check rejects every
        /// non-spam email before the assignment and status checks run.
        /// </summary>
        public EmailSpamCountInfo(string sql, long userId) : base(sql, new[] { Constants.Activities.Objects.SpamEmail.Id }, userId, Array.Empty<long>())
        {
        }

        public override bool DoesHandleItemEvent(ItemEventArgs e)
        {
            if (!base.DoesHandleItemEvent(e))
            {
                return false;
            }

            return IsAssignedToUser(e)
                && HasStatus(e, Constants.Activities.Dimensions.EmailStatusInbox.Id, Constants.Activities.Dimensions.EmailStatusInboxCompleted.Id);
        }
    }
}
