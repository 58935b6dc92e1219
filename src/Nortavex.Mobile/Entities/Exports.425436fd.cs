/*
 * Groups short string constants used as icon keys for mail items and for one calendar invitation
 * item. The class holds no state and only hands these fixed values to callers.
 */
namespace Nortavex.Mobile.Entities
{
    // ICONS ==========================================================================================================

    public sealed class EmailIcons
    {
        public const string EmailReceivedUnread = "emRcvUnr";
        public const string EmailForward = "emFwd";
        public const string EmailReply = "emRpl";
        public const string EmailDraft = "emDraft";
        public const string EmailErroneous = "emErr";
        public const string EmailReceivedRead = "emRcvRead";
        public const string EmailSent = "emSent";
        public const string EmailOutbox = "emOut";

        public const string CalendarMailReceived = "invRcv";
    }
}
