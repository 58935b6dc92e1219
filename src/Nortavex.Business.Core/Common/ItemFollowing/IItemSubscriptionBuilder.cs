/*
 * Declares building item subscription notification texts for creation, status updates by a user,
 * assignment, unassignment, and deletion of assigned items. It also declares getting a subject
 * line for an item and the property names that trigger notifications on change.
 */
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Common.ItemFollowing
{
    public interface IItemSubscriptionBuilder
    {
        ItemSubscriptionNotification BuildCreateNotificationText(ItemUniqueId itemId, DateTime date);
        ItemSubscriptionNotification BuildStatusUpdateNotificationText(ItemEventArgs e, long userId);
        ItemSubscriptionNotification BuildItemAssignmentNotificationText(ItemEventArgs e);
        ItemSubscriptionNotification BuildAssignedItemDeletedNotificationText(ItemEventArgs e);
        ItemSubscriptionNotification BuildItemUnassignmentNotificationText(ItemEventArgs e);

        string GetSubject(ItemUniqueId itemId);

        IEnumerable<string> GetNotifyOnChangePropertyNames();
    }
}
