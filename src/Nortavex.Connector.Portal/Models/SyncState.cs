/*
 * Base checkpoint for a sync run: the previous date is fixed at construction, the next date may
 * only equal or follow it, and AbortSave vetoes saving with no way to undo it.
 */
using System;

namespace Nortavex.Connector.Portal.Models
{
    public abstract class SyncState
    {
        private DateTime nextDate;

        protected SyncState(long settingsId, DateTime previousDate)
        {
            UserSettingsId = settingsId;
            PreviousSyncDate = previousDate;

            CanSave = true;
        }

        public long UserSettingsId { get; private set; }

        public DateTime PreviousSyncDate { get; private set; }

        public DateTime NextSyncDate
        {
            get
            {
                // Until it is set this is default(DateTime), which the repository treats as "no
                // next date".
                return nextDate;
            }
            set
            {
                // Equal dates pass despite the wording of the message. With a previous date of
                // 10:00, a next date of 10:00 is accepted and 09:59 throws.
                if (value < PreviousSyncDate)
                {
                    throw new ArgumentException(
                        $"Next sync state date [{value:yyyy-MM-dd HH:mm:ss}] should be greater than current state date [{PreviousSyncDate:yyyy-MM-dd HH:mm:ss}]");
                }

                nextDate = value;
            }
        }

        public bool CanSave { get; private set; }

        public void AbortSave()
        {
            CanSave = false;
        }
    }
}
