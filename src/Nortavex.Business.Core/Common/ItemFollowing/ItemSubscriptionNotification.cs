
/*
 * Holds a notification's subject and localizable message. Both are fixed by the constructor and
 * are read-only outside the class.
 */
namespace Nortavex.Business.Common.ItemFollowing
{
    public class ItemSubscriptionNotification
    {
        public string Subject { get; private set; }
        public LocalizableMessage Message { get; private set; }

        public ItemSubscriptionNotification(string subject, LocalizableMessage message)
        {
            Subject = subject;
            Message = message;
        }
    }
}
