// Stand-in for MailBee.NET (not served by any registry): e-mail addresses of a message, parsed and
// written with MimeKit.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using MimeKit;

namespace MailBee.Mime
{
    public class EmailAddress
    {
        public string Email { get; set; }

        public string DisplayName { get; set; }

        /// <summary>"Name &lt;address&gt;" or the bare address; text that is no address is kept as the address.</summary>
        public string AsString
        {
            get => this.ToMailbox()?.ToString() ?? string.Empty;
            set
            {
                if (!string.IsNullOrWhiteSpace(value) && MailboxAddress.TryParse(value, out var mailbox))
                {
                    this.Email = mailbox.Address;
                    this.DisplayName = mailbox.Name;
                }
                else
                {
                    this.Email = value?.Trim();
                    this.DisplayName = null;
                }
            }
        }

        internal static EmailAddress From(MailboxAddress mailbox) =>
            new EmailAddress { Email = mailbox?.Address, DisplayName = mailbox?.Name };

        internal MailboxAddress ToMailbox() =>
            string.IsNullOrEmpty(this.Email) ? null : new MailboxAddress(this.DisplayName, this.Email);

        internal void WriteTo(InternetAddressList list)
        {
            list.Clear();
            var mailbox = this.ToMailbox();
            if (mailbox != null) list.Add(mailbox);
        }
    }

    public class EmailAddressCollection : IEnumerable
    {
        private readonly List<EmailAddress> items = new List<EmailAddress>();

        public int Count => this.items.Count;

        public EmailAddress this[int index] => this.items[index];

        /// <summary>The addresses separated by commas; setting it parses such a list.</summary>
        public string AsString
        {
            get => string.Join(", ", this.items.Select(a => a.AsString));
            set
            {
                this.items.Clear();
                if (string.IsNullOrWhiteSpace(value)) return;
                if (InternetAddressList.TryParse(value, out var list))
                {
                    this.items.AddRange(From(list).items);
                }
                else
                {
                    foreach (var part in value.Split(',', ';').Where(p => !string.IsNullOrWhiteSpace(p)))
                        this.items.Add(new EmailAddress { AsString = part });
                }
            }
        }

        internal void Add(EmailAddress address) => this.items.Add(address);

        public IEnumerator GetEnumerator() => this.items.GetEnumerator();

        internal static EmailAddressCollection From(InternetAddressList list)
        {
            var result = new EmailAddressCollection();
            foreach (var mailbox in list.Mailboxes)
                result.items.Add(EmailAddress.From(mailbox));
            return result;
        }

        internal void WriteTo(InternetAddressList list)
        {
            list.Clear();
            list.AddRange(this.items.Select(a => a.ToMailbox()).Where(m => m != null));
        }
    }
}
