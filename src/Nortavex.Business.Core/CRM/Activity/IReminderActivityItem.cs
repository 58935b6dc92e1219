/*
 * Declares reminder actions for an activity: set, set relative to start, dismiss, snooze by
 * minutes, and complete.
 */
using System;

namespace Nortavex.Business.CRM.Activity
{
    public interface IReminderActivityItem
    {
        void SetReminder(DateTime? dateTime);
        void SetReminderBeforeStart(int minutes);
        void DismissReminder();
        void Snooze(int minutes);
        void Complete();
    }
}
