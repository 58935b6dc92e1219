/*
 * Builds the localized notifications sent to followers of an item when it is created, has a status
 * change, or is assigned, unassigned or deleted while assigned. Each builder takes its subject
 * from the subclass's GetSubject and puts it, with the date and where used the item's type, into a
 * LocalizableMessage. It then wraps the subject and message in an ItemSubscriptionNotification.
 * For status updates, the subclass's watched property names are filtered to those whose new and
 * Original_ values differ in the event. Each such property is rendered as an old line and a new
 * line, with captions in the given user's language.
 */
namespace Nortavex.Business.Service.ItemFollowing.Builders
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Text.RegularExpressions;
    using Nortavex.ObjectModel;

    /// <summary>
    /// Formats notificaion message text for item subscriptions
    /// </summary>
    public abstract class NotificationBuilderBase : Nortavex.Business.Common.ItemFollowing.IItemSubscriptionBuilder
    {
        /// <summary>
        /// The longest text value shown in a change line. Longer text keeps its first 37 characters
        /// plus "...", exactly 40 in total.
        /// </summary>
        protected const int MaximumChangeInfoLength = 40;
        protected readonly Portal portal;

        /// <summary>
        /// The subclasses shown read one row by item ID and throw ArgumentException when it is
        /// missing. Every Build method therefore needs the item's row, except unassignment when the
        /// event carries a stored caption.
        /// </summary>
        public abstract string GetSubject(ItemUniqueId itemId);
        /// <summary>
        /// Determines which property changes should be monitored for a specific business object
        /// </summary>
        public abstract IEnumerable<string> GetNotifyOnChangePropertyNames();

        public NotificationBuilderBase(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Constructs notification text for an object
        /// </summary>
        public virtual Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification BuildCreateNotificationText(ItemUniqueId itemId, DateTime date)
        {
            string subject = GetSubject(itemId);
            string message =
@"A new [{Object:medium}] was created
[{Subject}]
[{Date:g}]";
            // Fixed identifier plus default text. The [{Name:format}] placeholders are filled by
            // the Set calls that follow, for example Object from the item's Boid in medium form.
            Nortavex.LocalizableMessage title = new Nortavex.LocalizableMessage("ObjectCreateEventNotificationText", message);
            title.SetId("Object", itemId.Boid);
            title.SetString("Subject", subject);
            title.SetDateTime("Date", date);
            return new Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification(subject, title);
        }

        /// <summary>
        /// Constructs notification text for an object status update
        /// </summary>
        public virtual Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification BuildStatusUpdateNotificationText(ItemEventArgs e, long userId)
        {
            // The language number is formatted as two digits for each caption lookup, for example
            // 3 becomes "03".
            var userLanguage = portal.TryGetUserLanguageNumber(userId);
            string subject = GetSubject(e.ItemId);
            string message =
@"[{Subject}]
[{Date:g}]
[{Change}]";
            Nortavex.LocalizableMessage title = new Nortavex.LocalizableMessage("ItemUpdateNotificationText", message);
            title.SetString("Subject", subject);
            title.SetDateTime("Date", e.DateTime);
            StringBuilder changeInfo = new StringBuilder();
            // Each block starts with a line break when text precedes it and also ends with one, so
            // consecutive properties are separated by a blank line.
            foreach (string propertyName in GetUpdatedPropertyNames(e))
            {
                if (changeInfo.Length > 0) changeInfo.Append(Environment.NewLine);
                changeInfo.Append(portal.Translation.GetFieldCaption(propertyName, userLanguage.ToString("00"), null));
                changeInfo.Append(" (");
                changeInfo.Append(portal.Translation.GetFieldCaption("Old", userLanguage.ToString("00"), null));
                changeInfo.Append("): ");
                string propertyValue = null;
                // The old value comes from the Original_ prefixed entry. GetUpdatedPropertyNames
                // has already required both entries to exist.
                e.TryGetValue("Original_" + propertyName, ref propertyValue);
                changeInfo.Append(GetPropertyDisplayValue(propertyValue));
                changeInfo.Append(Environment.NewLine);
                changeInfo.Append(portal.Translation.GetFieldCaption(propertyName, userLanguage.ToString("00"), null));
                changeInfo.Append(" (");
                changeInfo.Append(portal.Translation.GetFieldCaption("New", userLanguage.ToString("00"), null));
                changeInfo.Append("): ");
                // The same variable is reused for the new value; it is overwritten because this
                // entry is known to exist.
                e.TryGetValue(propertyName, ref propertyValue);
                changeInfo.Append(GetPropertyDisplayValue(propertyValue));
                changeInfo.Append(Environment.NewLine);
            }
            // With no changed properties, the Change placeholder receives an empty string.
            title.SetString("Change", changeInfo.ToString());
            return new Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification(subject, title);
        }

        /// <summary>
        /// Turns a raw event value into display text, checking in order for empty, date, item ID
        /// and then plain text. Because the date check comes first, a value that parses as a date
        /// is never looked up as an item.
        /// </summary>
        private string GetPropertyDisplayValue(string propertyValue)
        {
            if (string.IsNullOrEmpty(propertyValue))
            {
                return string.Empty;
            }

            DateTime dateTimeValue;
            if (DateTime.TryParse(propertyValue, out dateTimeValue))
            {
                // Shown as local time in the general short format, followed by the offset written
                // by the K specifier.
                DateTime converted = TimeZoneInfo.ConvertTime(dateTimeValue, TimeZoneInfo.Local);
                return converted.ToString("g") + " " + converted.ToString("%K");
            }

            long itemId;
            // Whole numbers are tried as item IDs. A failed cache lookup, or an empty caption, is
            // ignored and the number falls through to be shown as text.
            if (long.TryParse(propertyValue, out itemId))
            {
                try
                {
                    string itemCaption = portal.Cache.GetItemTextMedium(itemId);
                    if (!string.IsNullOrEmpty(itemCaption))
                    {
                        return itemCaption;
                    }
                }
                catch
                {
                }
            }

            // Each tab, line feed or carriage return becomes one space, so a CR LF pair becomes
            // two spaces and the value stays on one line.
            propertyValue = Regex.Replace(propertyValue, @"\t|\n|\r", " ");
            if (propertyValue.Length <= MaximumChangeInfoLength)
            {
                return propertyValue;
            }
            else
            {
                // Example: a 55-character value becomes its first 37 characters plus "...", 40
                // characters in all.
                return propertyValue.Substring(0, MaximumChangeInfoLength - 3) + "...";
            }
        }

        /// <summary>
        /// Constructs notification text for an item assignment
        /// </summary>
        public virtual Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification BuildItemAssignmentNotificationText(ItemEventArgs e)
        {
            string subject = GetSubject(e.ItemId);
            string message =
@"You have been assigned to [{Object:medium}]
[{Subject}]
[{Date:g}]";
            Nortavex.LocalizableMessage title = new Nortavex.LocalizableMessage("ItemAssignmentNotificationText", message);
            title.SetId("Object", e.ItemId.Boid);
            title.SetString("Subject", subject);
            title.SetDateTime("Date", e.DateTime);
            return new Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification(subject, title);
        }

        /// <summary>
        /// Constructs notification text for a deleted assigned item
        /// </summary>
        public virtual Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification BuildAssignedItemDeletedNotificationText(ItemEventArgs e)
        {
            string subject = GetSubject(e.ItemId);
            string message =
@"Item [{Object:medium}] assigned to you was deleted
[{Subject}]
[{Date:g}]";
            Nortavex.LocalizableMessage title = new Nortavex.LocalizableMessage("AssignedItemDeletedNotificationText", message);
            title.SetId("Object", e.ItemId.Boid);
            title.SetString("Subject", subject);
            title.SetDateTime("Date", e.DateTime);
            return new Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification(subject, title);
        }

        /// <summary>
        /// Constructs notification text for an item unassignment
        /// </summary>
        public virtual Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification BuildItemUnassignmentNotificationText(ItemEventArgs e)
        {
            // The event may carry a caption captured before deletion. Using it skips GetSubject,
            // which needs the item's row to exist.
            string subject = null;
            if (!e.TryGetValue("ItemDeletedCaption", ref subject))
            {
                subject = GetSubject(e.ItemId);
            }
            string message =
@"You have been unassigned from [{Object:medium}]
[{Subject}]
[{Date:g}]";
            Nortavex.LocalizableMessage title = new Nortavex.LocalizableMessage("ItemUnassignmentNotificationText", message);
            title.SetId("Object", e.ItemId.Boid);
            title.SetString("Subject", subject);
            title.SetDateTime("Date", e.DateTime);
            return new Nortavex.Business.Common.ItemFollowing.ItemSubscriptionNotification(subject, title);
        }

        /// <summary>
        /// Gets properties of an object that were updated and that should be reported
        /// </summary>
        private IEnumerable<string> GetUpdatedPropertyNames(ItemEventArgs e)
        {
            // Lazy iterator: each watched name is checked only as the caller reaches it.
            foreach (string propertyName in GetNotifyOnChangePropertyNames())
            {
                string newValue = null, oldValue = null;
                // A property counts only if both its new and Original_ values are present; if
                // either is missing it is silently skipped. It is reported when the values differ,
                // or when both are exactly 50 characters long even if they are equal.
                if (e.TryGetValue(propertyName, ref newValue)
                    && e.TryGetValue("Original_" + propertyName, ref oldValue)
                    && (!string.Equals(newValue, oldValue) || newValue.Length == 50 && oldValue.Length == 50))
                {
                    yield return propertyName;
                }
            }
        }

        /// <summary>
        /// 0 is the fallback if TryGetValueAsInt64 does not set a value.
        /// </summary>
        protected long GetStatusId(ItemEventArgs e, string propertyName)
        {
            long statusId = 0;
            e.TryGetValueAsInt64(propertyName, ref statusId);
            return statusId;
        }
    }
}
