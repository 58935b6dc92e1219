using System.Collections.Generic;

namespace Nortavex.Connector.Portal.Settings
{
    /// <summary>
    /// Mail account settings as loaded for a connector.
    /// </summary>
    public class EmailAccount
    {
        public long Id { get; set; }
        public long ItemId { get; set; }
        public long ItemBoid { get; set; }
        public string Email { get; set; }
        public bool IsAutoReplyEnabled { get; set; }
        public long EmailPrivateId { get; set; }
        
        /// <summary>
        /// Collection of emails to send a copy of email to.
        /// </summary>
        public ICollection<string> CopyToEmails { get; set; }

        /// <summary>
        /// Other active mail accounts that receive a copy; always non-null when built by the
        /// loader.
        /// </summary>
        public ICollection<RecipientEmailAccount> CopyToEmailAccounts { get; set; }
    }
}
