using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Web;
using OblaTec.BW2Browser;

namespace Nortavex.Business.EmailAccountInfos
{
    /// <summary>
    /// One e-mail account that can send: its address, owner, security and encryption defaults, and
    /// how the body of a mail from it is built (template or layout, salutation, signature and, for
    /// replies, the original message).
    /// </summary>
    public abstract class EmailAccountInfo
    {
        /// <summary>
        /// Layout placeholders for the header of the original message in a reply.
        /// </summary>
        private const string FromPlaceholder = "<from>";
        private const string SentPlaceholder = "<sent>";
        private const string ToPlaceholder = "<to>";
        private const string CcPlaceholder = "<cc>";
        private const string SubjectPlaceholder = "<subject>";

        protected readonly Portal portal;

        protected EmailAccountInfo(Portal portal, long emailAccountId, string email)
        {
            this.portal = portal;
            EmailAccountId = emailAccountId;
            Email = email;
        }

        public long EmailAccountId { get; }
        public string Email { get; }

        /// <summary>
        /// The security dimension of the account (private, team...); 0 when none is set.
        /// </summary>
        public long SecurityId { get; set; }

        /// <summary>
        /// The personnel or team the account belongs to.
        /// </summary>
        public long OwnerId { get; set; }

        public EmailFormat Format { get; set; }
        public EmailPurpose Purpose { get; protected set; }

        /// <summary>
        /// The message answered or forwarded; null for a new mail.
        /// </summary>
        public OriginalEmailContent OriginalContent { get; set; }

        public bool HasPrivateKey { get; set; }
        public bool EncryptByDefault { get; set; }
        public bool SignByDefault { get; set; }

        public abstract bool ReplaceSignatureNeedTemplateReplacement(string remarks);
        public abstract bool ContainsSignature(long signatureId);
        public abstract string ReplaceSignatureById(long signatureId, string LayoutTemplate, Dictionary<string, byte[]> originalPictures);
        public abstract string ReplaceSignature(string LayoutTemplate, Dictionary<string, byte[]> pictures, long languageId = 0);
        public abstract string ReplaceSalutation(string LayoutTemplate, string salutation, Dictionary<string, byte[]> originalPictures);
        public abstract bool HasMultipleSignatures();
        public abstract bool HasLanguageSpecificSignatures();
        public abstract long GetCurrentLanguageId();
        public abstract void ResetCurrentSignature();

        /// <summary>
        /// Called when this account becomes the sender in place of other (null when there was
        /// none), so that it can tell whether the body must be built again.
        /// </summary>
        internal abstract void SetReplaceSignatureRequiresTemplateReplacement(EmailAccountInfo other);

        /// <summary>
        /// The body before salutation and signature are filled in; pictures it needs are added.
        /// </summary>
        protected abstract string GetTemplateText(Dictionary<string, byte[]> pictures);

        /// <summary>
        /// Fields of the account's owner named in the text ("[{Personnel_FirstName}]") are filled
        /// in from the portal's cache; a text without fields, or an account without owner, stays
        /// as it is.
        /// </summary>
        protected string ReplaceSignaturePlaceholders(string text)
        {
            if (string.IsNullOrEmpty(text) || OwnerId == 0 || text.IndexOf("[{", StringComparison.Ordinal) < 0)
            {
                return text;
            }

            return portal.Cache.GetItemText(OwnerId, text);
        }

        /// <summary>
        /// Fills the header of the original message into a reply's layout: sender, date sent,
        /// recipients and subject. Without an original message they become empty.
        /// </summary>
        protected string ReplaceLayoutTemplatePlaceholders(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }

            var original = OriginalContent;
            text = ReplacePlaceholder(text, FromPlaceholder, original?.SenderEmail);
            text = ReplacePlaceholder(text, SentPlaceholder, original == null || original.DateSent == DateTime.MinValue ? null : original.DateSent.ToString("g"));
            text = ReplacePlaceholder(text, ToPlaceholder, original?.RecipientsTo);
            text = ReplacePlaceholder(text, CcPlaceholder, original?.RecipientsCc);
            text = ReplacePlaceholder(text, SubjectPlaceholder, original?.Subject);
            return text;
        }

        /// <summary>
        /// In an HTML body the placeholder stands HTML-encoded and the value is encoded the same
        /// way; a plain text body takes both as they are. Case is ignored.
        /// </summary>
        private string ReplacePlaceholder(string text, string placeholder, string value)
        {
            var html = Format == EmailFormat.Html;
            var search = html ? HttpUtility.HtmlEncode(placeholder) : placeholder;
            var replacement = html ? HttpUtility.HtmlEncode(value ?? string.Empty) : value ?? string.Empty;
            return Regex.Replace(text, Regex.Escape(search), replacement.Replace("$", "$$"), RegexOptions.IgnoreCase);
        }

        public override string ToString()
        {
            return string.Format("{0} ({1}, {2})", Email, EmailAccountId, GetType().Name);
        }
    }
}
