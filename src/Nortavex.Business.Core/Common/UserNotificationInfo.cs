/*
 * Describes one notification for a user: its id, type, initiator, subject and text, optional
 * related and source items, and whether its alert window was shown.
 */
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public class UserNotificationInfo
    {
        public ItemUniqueId Id { get; set; }

        public long TypeId { get; set; }

        public string InitiatorName { get; set; }

        public string Subject { get; set; }

        public string Text { get; set; }

        public ItemUniqueId? ItemId { get; set; }

        public bool WasAlertWindowShown { get; set; }

        public ItemUniqueId? SourceItemId { get; set; }

        public long PrivateNotificationId { get; set; }
    }
}
