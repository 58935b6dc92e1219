using System;
using System.Collections.Generic;
using MailBee.Mime;
using MailBee.Tnef;
using OblaTec.BusinessSuite;

namespace Nortavex.Connectivity.Mime.Tnef
{
	/// <summary>
	/// Pulls attachment data out of TNEF blobs, including attachments of messages embedded within
	/// them.
	/// </summary>
	public class TnefConverter : ITnefConverter
	{
		#region ITnefConverter Members

		public List<AttachmentData> ExctractAttachmentsFromTnef(byte[] tnefData)
		{
            List<AttachmentData> attachments = new List<AttachmentData>();
			// Properties are ignored; only the attachment parts are parsed.
			AttachmentCollection attachs = TnefParser.GetAttachments(tnefData, TnefExtractionOptions.IgnoreProperties);

            attachments.AddRange(this.RecursivelySaveAllAttachmentsFromTnef(attachs, true));

            return attachments;
		}

        /// <summary>
        /// Iterates through attachments and collects them, including the attachments of
        /// encapsulated MS MAPI messages. Outlook 2007 uses this technique for forwrarded emails.
        /// </summary>
        /// <param name="attachs">Collection of attachments to collect.</param>
        /// <param name="ignoreMessageBody">Whether the rich text message body is skipped.</param>
        private List<AttachmentData> RecursivelySaveAllAttachmentsFromTnef(AttachmentCollection attachs, bool ignoreMessageBody)
        {
            List<AttachmentData> attachments = new List<AttachmentData>();

            foreach (Attachment eachAttach in attachs)
            {
                if (eachAttach.IsMessageInside)
                {
                    // attach is another e-mail message, may have its own attachments
                    MailMessage subMail = eachAttach.GetEncapsulatedMessage();
                    // Nested messages are searched with ignoreMessageBody false, so their rich
                    // text body file is kept as an ordinary attachment.
                    attachments.AddRange(this.RecursivelySaveAllAttachmentsFromTnef(subMail.Attachments, false));
                }
                else
                {
                    // Only at the top level, the rich text body that TNEF carries as an attachment
                    // is skipped, since it is the message body rather than a user file.
                    if(ignoreMessageBody && "richbody.rtf".Equals(eachAttach.Filename, StringComparison.InvariantCultureIgnoreCase)
                        && "application/octet-stream".Equals(eachAttach.ContentType))
                    {
                        continue;
                    }

                    attachments.Add(new AttachmentData(eachAttach.Filename, eachAttach.GetData()));
                }
            }

            return attachments;
        }
		#endregion
	}
}
