// Stand-in for MailBee.NET (not served by any registry): attachments and extra text parts of a
// message, each a MimeKit entity underneath.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using MimeKit;
using MimeKit.Tnef;

namespace MailBee.Mime
{
    public class Attachment
    {
        private readonly bool inRelated;
        private readonly bool embeddedMessage;

        internal Attachment(MimeEntity entity, bool inRelated, bool embeddedMessage)
        {
            this.Entity = entity;
            this.inRelated = inRelated;
            this.embeddedMessage = embeddedMessage;
        }

        internal MimeEntity Entity { get; }

        /// <summary>The file name; a message attachment without one is named after its subject.</summary>
        public string Filename
        {
            get
            {
                var name = (this.Entity as MimePart)?.FileName ?? this.Entity.ContentDisposition?.FileName ?? this.Entity.ContentType.Name;
                if (string.IsNullOrEmpty(name) && this.IsMessageInside)
                    name = (this.GetEncapsulatedMessage().Subject ?? "message") + ".eml";
                return name ?? string.Empty;
            }
        }

        /// <summary>The name given in the Content-Type, else the file name.</summary>
        public string Name => this.Entity.ContentType.Name ?? this.Filename;

        /// <summary>The media type without parameters, e.g. "text/calendar".</summary>
        public string ContentType => this.Entity.ContentType.MimeType.ToLowerInvariant();

        internal string ContentID => this.Entity.ContentId;

        public bool IsInline =>
            this.Entity.ContentDisposition != null
                ? !this.Entity.ContentDisposition.IsAttachment
                : this.inRelated && this.Entity.ContentId != null;

        public long Size => this.GetData().Length;

        /// <summary>The name the attachment was saved as for the HTML body (see GetHtmlAndRelatedFilesInMemory).</summary>
        public string SavedAs { get; internal set; }

        public bool IsTnef =>
            !this.embeddedMessage && (this.Entity is TnefPart
                || string.Equals(this.Filename, "winmail.dat", StringComparison.OrdinalIgnoreCase));

        /// <summary>Whether the attachment is an e-mail message of its own.</summary>
        public bool IsMessageInside => this.Entity is MessagePart || this.embeddedMessage;

        public MailMessage GetEncapsulatedMessage()
        {
            if (this.Entity is MessagePart part) return new MailMessage(part.Message);
            if (this.embeddedMessage) return new MailMessage(((TnefPart)this.Entity).ConvertToMessage());
            return null;
        }

        /// <summary>The decoded content.</summary>
        public byte[] GetData()
        {
            using (var stream = new MemoryStream())
            {
                if (this.Entity is MessagePart part) part.Message.WriteTo(new FormatOptions { NewLineFormat = NewLineFormat.Dos }, stream);
                else ((MimePart)this.Entity).Content?.DecodeTo(stream);
                return stream.ToArray();
            }
        }

        /// <summary>Writes the content to <paramref name="path"/>; false if the file exists and may not be overwritten.</summary>
        public bool Save(string path, bool overwrite)
        {
            if (!overwrite && File.Exists(path)) return false;
            File.WriteAllBytes(path, this.GetData());
            return true;
        }

        public AttachmentCollection GetAttachmentsFromTnef(TnefExtractionOptions options) =>
            MailBee.Tnef.TnefParser.GetAttachments(this.GetData(), options);
    }

    public class AttachmentCollection : IEnumerable
    {
        private readonly MailMessage owner;
        private readonly List<Attachment> items = new List<Attachment>();

        internal AttachmentCollection(MailMessage owner)
        {
            this.owner = owner;
        }

        public int Count => this.items.Count;

        public Attachment this[int index] => this.items[index];

        public IEnumerator GetEnumerator() => this.items.GetEnumerator();

        internal void AddLoaded(Attachment attachment) => this.items.Add(attachment);

        /// <summary>Adds <paramref name="data"/> as an attachment named <paramref name="filename"/>;
        /// <paramref name="contentID"/> names an inline part the HTML body refers to.</summary>
        public void Add(byte[] data, string filename, string contentID, string contentType,
            HeaderCollection customHeaders, NewAttachmentOptions options, MailTransferEncoding mailEnc)
        {
            var part = new MimePart(string.IsNullOrEmpty(contentType) ? MimeKit.ContentType.Parse("application/octet-stream") : MimeKit.ContentType.Parse(contentType))
            {
                Content = new MimeContent(new MemoryStream(data ?? new byte[0])),
                ContentDisposition = new ContentDisposition((options & NewAttachmentOptions.Inline) != 0 ? ContentDisposition.Inline : ContentDisposition.Attachment),
                FileName = filename,
            };
            if (!string.IsNullOrEmpty(contentID)) part.ContentId = contentID;
            if (customHeaders != null)
                foreach (Header header in customHeaders) part.Headers.Add(header.Name, header.Value);
            part.ContentTransferEncoding = mailEnc == MailTransferEncoding.Base64
                ? ContentEncoding.Base64
                : part.GetBestEncoding(EncodingConstraint.SevenBit);
            this.items.Add(new Attachment(part, false, false));
            this.owner?.BodyChanged();
        }
    }

    /// <summary>A text part other than the plain and HTML bodies, e.g. text/calendar.</summary>
    public class TextBodyPart
    {
        private readonly ContentType contentType;

        internal TextBodyPart(TextPart part)
        {
            this.contentType = part.ContentType;
            this.Text = part.Text;
        }

        internal TextBodyPart(ContentType contentType)
        {
            this.contentType = contentType;
        }

        public string Text { get; set; }

        public bool IsICalendar => this.contentType.IsMimeType("text", "calendar");

        internal TextPart ToMime(string charset)
        {
            var part = new TextPart(this.contentType.MediaSubtype);
            foreach (var parameter in this.contentType.Parameters)
                part.ContentType.Parameters[parameter.Name] = parameter.Value;
            part.SetText(charset ?? "utf-8", this.Text ?? string.Empty);
            part.ContentTransferEncoding = part.GetBestEncoding(EncodingConstraint.SevenBit);
            return part;
        }
    }

    public class TextBodyPartCollection : IEnumerable
    {
        private readonly MailMessage owner;
        private readonly List<TextBodyPart> items = new List<TextBodyPart>();

        internal TextBodyPartCollection(MailMessage owner)
        {
            this.owner = owner;
        }

        public IEnumerator GetEnumerator() => this.items.GetEnumerator();

        internal void AddLoaded(TextBodyPart part) => this.items.Add(part);

        /// <summary>Adds an empty text part of <paramref name="contentType"/> (with parameters, e.g. "text/calendar; method=REQUEST").</summary>
        public TextBodyPart Add(string contentType)
        {
            var part = new TextBodyPart(MimeKit.ContentType.Parse(contentType));
            this.items.Add(part);
            this.owner.BodyChanged();
            return part;
        }
    }
}
