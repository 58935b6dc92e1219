/*
 * Holds, as settable properties without logic, an email's identity, its sender and recipient
 * strings, subject, assigned user, team, project and private dimension ids, encryption flags and a
 * list of recipients for whom encryption is not supported.
 */
using System.Collections.Generic;

namespace Nortavex.Business.CRM.Email
{
    public class CanSendParameters
    {
        public Nortavex.ObjectModel.ItemUniqueId EmailUniqueId { get; set; }
        public bool SearchCheckedOutAttachments { get; set; }

        public string EmailTo { get; set; }
        public string EmailCc { get; set; }
        public string EmailBcc { get; set; }
        public string EmailFrom { get; set; }
        public long AssignedToUserId { get; set; }
        public long AssignedToTeamId { get; set; }
        public long ProjectId { get; set; }
        public long PrivateDimensionId { get; set; }
        public string Subject { get; set; }
        public bool Encrypt { get; set; }
        public bool IsFromTeamEmailAddress { get; set; }
        public IReadOnlyList<string> EncryptionNotSupportedRecipients { get; set; }
    }
}
