// Stand-in for MailBee.NET (not served by any registry): reads the attachments of a TNEF
// (winmail.dat) blob, handing the decoding on to MimeKit.Tnef.
using System.IO;
using MailBee.Mime;
using AttachmentCollection = MailBee.Mime.AttachmentCollection;
using Attachment = MailBee.Mime.Attachment;
using MimeKit;
using MimeKit.Tnef;

namespace MailBee.Tnef
{
    public static class TnefParser
    {
        /// <summary>The attachments in <paramref name="tnefData"/>; the RTF body comes as
        /// "richbody.rtf" (application/octet-stream), embedded messages as message attachments.
        /// With <see cref="TnefExtractionOptions.Rtf"/> only the RTF body is returned.</summary>
        public static AttachmentCollection GetAttachments(byte[] tnefData, TnefExtractionOptions options)
        {
            var tnef = new TnefPart { Content = new MimeContent(new MemoryStream(tnefData)) };
            var result = new AttachmentCollection(null);
            var rtfOnly = (options & TnefExtractionOptions.Rtf) != 0;
            foreach (var entity in Leaves(tnef.ConvertToMessage().Body))
            {
                if (entity is TextPart text && !text.IsAttachment)
                {
                    if (text.IsRichText)
                        result.Add(Bytes(text), "richbody.rtf", null, "application/octet-stream", null, NewAttachmentOptions.None, MailTransferEncoding.Base64);
                    continue;
                }
                if (!rtfOnly)
                    result.AddLoaded(new Attachment(entity, false, entity is TnefPart));
            }
            return result;
        }

        private static System.Collections.Generic.IEnumerable<MimeEntity> Leaves(MimeEntity entity)
        {
            if (entity is Multipart multipart)
            {
                foreach (var child in multipart)
                    foreach (var leaf in Leaves(child)) yield return leaf;
            }
            else if (entity != null)
            {
                yield return entity;
            }
        }

        private static byte[] Bytes(MimePart part)
        {
            using (var stream = new MemoryStream())
            {
                part.Content.DecodeTo(stream);
                return stream.ToArray();
            }
        }
    }
}
