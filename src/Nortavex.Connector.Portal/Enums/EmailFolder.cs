/*
 * Five mail folders with implicit values, Inbox being zero.
 */
namespace Nortavex.Connector.Portal.Enums
{
    public enum EmailFolder
    {
        Inbox,
        Draft,
        Outbox,
        Sent,
        Deleted
    }
}
