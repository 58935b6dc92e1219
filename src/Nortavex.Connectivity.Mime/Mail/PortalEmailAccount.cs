/*
 * Holds one active email account row as loaded by PortalEmailAccounts. Name is not stored; it is
 * looked up from the current portal instance's cache on every read and is null when ItemId is 0.
 */
namespace Nortavex.Connectivity.Mime.Mail
{
    internal class PortalEmailAccount
    {
        public long Id { get; set; }

        public long ItemId { get; set; }

        public long ItemBoid { get; set; }

        public string Email { get; set; }

        public long VisitCardId { get; set; }

        public long ReplyVisitCardId { get; set; }

        public string Name
        {
            get
            {
                return this.ItemId != 0
                    ? OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemTextMedium(this.ItemId)
                    : null;
            }
        }
    }
}
