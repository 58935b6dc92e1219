// Stand-in for MailBee.NET (not served by any registry): an e-mail message, kept as a MimeKit
// MimeMessage underneath. A loaded message keeps its MIME body as it came until its body,
// attachments or text parts are changed; then the body is built anew from them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MimeKit;
using MimeKit.Cryptography;
using MimeKit.Tnef;

namespace MailBee.Mime
{
    public class MailMessage
    {
        private MimeMessage mime;
        private MimeEntity loadedBody;
        private string html;
        private string plain;
        private Encoding headerEncoding;

        public MailMessage()
        {
            this.mime = new MimeMessage();
            this.From = new EmailAddress();
            this.To = new EmailAddressCollection();
            this.Cc = new EmailAddressCollection();
            this.Bcc = new EmailAddressCollection();
            this.ReplyTo = new EmailAddressCollection();
            this.Attachments = new AttachmentCollection(this);
            this.BodyParts = new TextBodyPartCollection(this);
        }

        internal MailMessage(MimeMessage message) : this()
        {
            this.Load(message);
        }

        internal MimeMessage Mime => this.mime;

        /// <summary>The body as loaded, or null once the message's content was changed.</summary>
        internal MimeEntity LoadedBody => this.loadedBody;

        public HeaderCollection Headers => new HeaderCollection(this);

        public MessageBuilderConfig Builder { get; } = new MessageBuilderConfig();

        public MessageParserConfig Parser => this.parser ?? (this.parser = new MessageParserConfig(this));
        private MessageParserConfig parser;

        public EmailAddress From { get; private set; }
        public EmailAddressCollection To { get; private set; }
        public EmailAddressCollection Cc { get; private set; }
        public EmailAddressCollection Bcc { get; private set; }
        public EmailAddressCollection ReplyTo { get; private set; }

        public AttachmentCollection Attachments { get; private set; }

        /// <summary>Text parts besides the plain and HTML bodies (e.g. text/calendar).</summary>
        public TextBodyPartCollection BodyParts { get; private set; }

        public string Charset { get; set; } = "utf-8";

        public string Subject
        {
            get => this.mime.Subject;
            set
            {
                if (this.headerEncoding != null && value != null)
                    this.mime.Headers.Replace(HeaderId.Subject, this.headerEncoding, value);
                else
                    this.mime.Subject = value;
            }
        }

        /// <summary>The Message-ID with its angle brackets.</summary>
        public string MessageID
        {
            get => string.IsNullOrEmpty(this.mime.MessageId) ? null : "<" + this.mime.MessageId + ">";
            set => this.mime.MessageId = value?.Trim().TrimStart('<').TrimEnd('>');
        }

        public DateTime Date
        {
            get => this.mime.Date.LocalDateTime;
            set => this.mime.Date = new DateTimeOffset(value);
        }

        /// <summary>When the message arrived: the date of the topmost Received header, or
        /// default(DateTime) without one.</summary>
        public DateTime DateReceived
        {
            get
            {
                var received = this.mime.Headers[HeaderId.Received];
                var semicolon = received?.LastIndexOf(';') ?? -1;
                return semicolon >= 0 && MimeKit.Utils.DateUtils.TryParse(received.Substring(semicolon + 1), out var date)
                    ? date.LocalDateTime
                    : default(DateTime);
            }
        }

        /// <summary>The address a read receipt goes to (Disposition-Notification-To).</summary>
        public string ConfirmRead
        {
            get => this.mime.Headers["Disposition-Notification-To"];
            set => this.SetHeader("Disposition-Notification-To", value);
        }

        public string ReturnPath => this.mime.Headers[HeaderId.ReturnPath]?.Trim().TrimStart('<').TrimEnd('>');

        public MailSensitivity Sensitivity
        {
            get
            {
                switch (this.mime.Headers["Sensitivity"]?.Trim().ToLowerInvariant())
                {
                    case null: return MailSensitivity.None;
                    case "personal": return MailSensitivity.Personal;
                    case "private": return MailSensitivity.Private;
                    case "company-confidential": return MailSensitivity.CompanyConfidential;
                    default: return MailSensitivity.Normal;
                }
            }
            set
            {
                string[] names = { null, "Normal", "Personal", "Private", "Company-Confidential" };
                this.SetHeader("Sensitivity", names[(int)value]);
            }
        }

        /// <summary>The Importance header, or else the X-Priority header.</summary>
        public MailPriority Importance
        {
            get
            {
                switch (this.mime.Headers[HeaderId.Importance]?.Trim().ToLowerInvariant())
                {
                    case "high": return MailPriority.High;
                    case "low": return MailPriority.Low;
                    case "normal": return MailPriority.Normal;
                }
                return this.Priority;
            }
            set
            {
                string[] names = { null, "high", "high", "normal", "low", "low" };
                this.SetHeader("Importance", names[(int)value]);
            }
        }

        /// <summary>The X-Priority header (1 highest to 5 lowest).</summary>
        public MailPriority Priority
        {
            get
            {
                var value = this.mime.Headers[HeaderId.XPriority]?.Trim();
                return !string.IsNullOrEmpty(value) && value[0] >= '1' && value[0] <= '5'
                    ? (MailPriority)(value[0] - '0')
                    : MailPriority.None;
            }
            set
            {
                string[] names = { null, "1 (Highest)", "2 (High)", "3 (Normal)", "4 (Low)", "5 (Lowest)" };
                this.SetHeader("X-Priority", names[(int)value]);
            }
        }

        public string BodyHtmlText
        {
            get => this.html ?? string.Empty;
            set { this.html = value; this.BodyChanged(); }
        }

        /// <summary>The plain-text body; with <see cref="MessageParserConfig.HtmlToPlainMode"/>
        /// IfNoPlain it is made from the HTML body when the message has none.</summary>
        public string BodyPlainText
        {
            get
            {
                if (string.IsNullOrEmpty(this.plain) && this.parser?.HtmlToPlainMode == HtmlToPlainAutoConvert.IfNoPlain && !string.IsNullOrEmpty(this.html))
                    return HtmlText.ToPlain(this.html, this.parser.HtmlToPlainOptions);
                return this.plain ?? string.Empty;
            }
        }

        public bool IsSigned =>
            this.loadedBody is MultipartSigned
            || (this.loadedBody is ApplicationPkcs7Mime p && p.SecureMimeType == SecureMimeType.SignedData);

        public bool IsEncrypted =>
            this.loadedBody is ApplicationPkcs7Mime p && p.SecureMimeType == SecureMimeType.EnvelopedData;

        public EmailAddressCollection GetAllRecipients()
        {
            var all = new EmailAddressCollection();
            foreach (var list in new[] { this.To, this.Cc, this.Bcc })
                foreach (EmailAddress address in list)
                    all.Add(address);
            return all;
        }

        /// <summary>Header values given later (Subject, Headers.Add) are encoded with <paramref name="encoding"/>.</summary>
        public void EncodeAllHeaders(Encoding encoding, HeaderEncodingOptions options)
        {
            // This stub only keeps the encoding for header values set afterwards and ignores
            // options, while MailBee.NET encodes the headers the message already has when it is
            // called.
            this.headerEncoding = encoding;
        }

        internal Encoding HeaderEncoding => this.headerEncoding;

        public void LoadMessage(byte[] data)
        {
            using (var stream = new MemoryStream(data))
                this.Load(MimeMessage.Load(stream));
        }

        public byte[] GetMessageRawData()
        {
            var message = this.ToMime();
            using (var stream = new MemoryStream())
            {
                // MIME's line end is CRLF on every platform (MimeKit's default follows the platform's).
                message.WriteTo(new FormatOptions { NewLineFormat = NewLineFormat.Dos }, stream);
                return stream.ToArray();
            }
        }

        /// <summary>The HTML body, where the cid: references to inline attachments are replaced by
        /// <paramref name="virtualPath"/> and a number; each such attachment's SavedAs holds that name.</summary>
        public string GetHtmlAndRelatedFilesInMemory(string virtualPath)
        {
            var text = this.html;
            if (string.IsNullOrEmpty(text)) return text;
            var number = 0;
            foreach (Attachment attachment in this.Attachments)
            {
                var cid = attachment.ContentID;
                if (string.IsNullOrEmpty(cid)) continue;
                var reference = "cid:" + cid;
                if (text.IndexOf(reference, StringComparison.OrdinalIgnoreCase) < 0) continue;
                attachment.SavedAs = virtualPath + (++number).ToString(System.Globalization.CultureInfo.InvariantCulture);
                text = ReplaceIgnoreCase(text, reference, attachment.SavedAs);
            }
            return text;
        }

        private static string ReplaceIgnoreCase(string text, string oldValue, string newValue)
        {
            var sb = new StringBuilder();
            int start = 0, index;
            while ((index = text.IndexOf(oldValue, start, StringComparison.OrdinalIgnoreCase)) >= 0)
            {
                sb.Append(text, start, index - start).Append(newValue);
                start = index + oldValue.Length;
            }
            return sb.Append(text, start, text.Length - start).ToString();
        }

        internal void BodyChanged()
        {
            this.loadedBody = null;
        }

        internal void ApplyParser()
        {
            if (this.parser?.PlainToHtmlMode == PlainToHtmlAutoConvert.IfNoHtml && string.IsNullOrEmpty(this.html) && !string.IsNullOrEmpty(this.plain))
                this.html = new MimeKit.Text.TextToHtml().Convert(this.plain);
        }

        private void SetHeader(string name, string value)
        {
            if (value == null) this.mime.Headers.RemoveAll(name);
            else this.mime.Headers.Replace(name, value);
        }

        /// <summary>The message as MIME: the address fields written into the headers, the body as
        /// loaded or built from the text bodies, text parts and attachments.</summary>
        internal MimeMessage ToMime()
        {
            this.From.WriteTo(this.mime.From);
            this.To.WriteTo(this.mime.To);
            this.Cc.WriteTo(this.mime.Cc);
            this.Bcc.WriteTo(this.mime.Bcc);
            this.ReplyTo.WriteTo(this.mime.ReplyTo);
            this.mime.Body = this.loadedBody ?? this.BuildBody();
            return this.mime;
        }

        /// <summary>A new message with this message's headers and <paramref name="body"/>.</summary>
        internal MailMessage WithBody(MimeEntity body)
        {
            var source = this.ToMime();
            var copy = new MimeMessage();
            copy.Headers.Clear();
            foreach (var header in source.Headers)
                copy.Headers.Add(header.Clone());
            copy.Body = body;
            return new MailMessage(copy);
        }

        private MimeEntity BuildBody()
        {
            var texts = new List<MimeEntity>();
            var plainText = this.plain;
            if (string.IsNullOrEmpty(plainText) && this.Builder.HtmlToPlainMode == HtmlToPlainAutoConvert.IfNoPlain && !string.IsNullOrEmpty(this.html))
                plainText = HtmlText.ToPlain(this.html, this.Builder.HtmlToPlainOptions);
            if (!string.IsNullOrEmpty(plainText)) texts.Add(this.NewTextPart("text/plain", plainText));
            if (!string.IsNullOrEmpty(this.html)) texts.Add(this.NewTextPart("text/html", this.html));
            foreach (TextBodyPart part in this.BodyParts)
                texts.Add(part.ToMime(this.Charset));
            if (texts.Count == 0) texts.Add(this.NewTextPart("text/plain", string.Empty));

            MimeEntity body = texts.Count == 1 ? texts[0] : Combine("alternative", texts);

            var attachments = this.Attachments.Cast<Attachment>().ToList();
            var related = attachments.Where(a => a.IsInline && !string.IsNullOrEmpty(a.ContentID)).ToList();
            if (related.Count > 0)
                body = Combine("related", new[] { body }.Concat(related.Select(a => a.Entity)));
            var mixed = attachments.Except(related).ToList();
            if (mixed.Count > 0)
                body = Combine("mixed", new[] { body }.Concat(mixed.Select(a => a.Entity)));
            return body;
        }

        private TextPart NewTextPart(string mediaType, string text)
        {
            var part = new TextPart(ContentType.Parse(mediaType).MediaSubtype);
            part.SetText(this.Charset ?? "utf-8", text);
            part.ContentTransferEncoding = part.GetBestEncoding(EncodingConstraint.SevenBit);
            return part;
        }

        private static Multipart Combine(string subtype, IEnumerable<MimeEntity> parts)
        {
            var multipart = new Multipart(subtype);
            foreach (var part in parts) multipart.Add(part);
            return multipart;
        }

        private void Load(MimeMessage message)
        {
            this.mime = message;
            this.From = EmailAddress.From(message.From.Mailboxes.FirstOrDefault());
            this.To = EmailAddressCollection.From(message.To);
            this.Cc = EmailAddressCollection.From(message.Cc);
            this.Bcc = EmailAddressCollection.From(message.Bcc);
            this.ReplyTo = EmailAddressCollection.From(message.ReplyTo);
            this.Attachments = new AttachmentCollection(this);
            this.BodyParts = new TextBodyPartCollection(this);
            this.html = null;
            this.plain = null;
            this.Read(message.Body, false);
            this.loadedBody = message.Body;
        }

        /// <summary>Sorts the MIME tree into text bodies, other text parts and attachments.</summary>
        private void Read(MimeEntity entity, bool related)
        {
            switch (entity)
            {
                case null:
                    return;
                case MultipartSigned signed:
                    // The signed content only; the signature part is no attachment of its own.
                    if (signed.Count > 0) this.Read(signed[0], false);
                    return;
                case Multipart multipart:
                    var isRelated = multipart.ContentType.IsMimeType("multipart", "related");
                    foreach (var child in multipart) this.Read(child, isRelated);
                    return;
                case TextPart text when !text.IsAttachment && text.IsHtml && this.html == null:
                    this.html = text.Text;
                    return;
                case TextPart text when !text.IsAttachment && text.IsPlain && this.plain == null:
                    this.plain = text.Text;
                    return;
                case TextPart text when !text.IsAttachment && !(related && text.ContentId != null):
                    this.BodyParts.AddLoaded(new TextBodyPart(text));
                    return;
                default:
                    this.Attachments.AddLoaded(new Attachment(entity, related, false));
                    return;
            }
        }
    }

    /// <summary>How a message body is built.</summary>
    public class MessageBuilderConfig
    {
        public HtmlToPlainAutoConvert HtmlToPlainMode { get; set; }
        public HtmlToPlainConvertOptions HtmlToPlainOptions { get; set; }
    }

    /// <summary>How a loaded message's bodies are read.</summary>
    public class MessageParserConfig
    {
        private readonly MailMessage message;

        internal MessageParserConfig(MailMessage message)
        {
            this.message = message;
        }

        public HtmlToPlainAutoConvert HtmlToPlainMode { get; set; }
        public HtmlToPlainConvertOptions HtmlToPlainOptions { get; set; }
        public PlainToHtmlAutoConvert PlainToHtmlMode { get; set; }

        /// <summary>Applies the settings to the loaded message (e.g. makes the HTML body from the plain text).</summary>
        public void Apply()
        {
            this.message.ApplyParser();
        }
    }
}
