/*
 * Converts between portal Email business items and MailBee MailMessage objects, in both
 * directions. On export, item properties become From, recipients, priority and headers. Item
 * pictures become inline cid attachments and item documents become file attachments, optionally
 * followed by a visit card, an iCal part and S/MIME signing and encryption. On import, raw or
 * parsed MIME is optionally decrypted and verified, then mapped onto a builder-created item. The
 * item is saved through the storage, and each allowed attachment is written to a temporary folder
 * and registered against it. Inline images travel as "Temp_files\" references in the body HTML,
 * with their data in the item's Pictures collection.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BusinessSuite.Common;
using MailBee;
using MailBee.Html;
using MailBee.Mime;
using MailBee.Security;
using Nortavex.Business;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.Mime.iCal;
using Nortavex.Connectivity.Mime.Vcf;
using Nortavex.Controls;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;
using Attachment = MailBee.Mime.Attachment;
using MailMessage = MailBee.Mime.MailMessage;

namespace Nortavex.Connectivity.Mime.Mail
{
	/// <summary>
	/// One instance holds the portal and S/MIME helper captured at construction; the boolean
	/// properties, set before converting, choose which optional steps each conversion runs.
	/// </summary>
	public class EmailConverter : IEmailConverter, IMailBeeConverter
	{
		/// <summary>
		/// Marker prefix handed to MailBee when it extracts the HTML body and related files; the
		/// body then names each related file by this prefix followed by digits, which
		/// ConvertCidToInlineAttachmentFileNames scans for and rewrites.
		/// </summary>
		const string VirtualPathPrefix = "==0EAC93C4-4F34-4565-986C-3CD6DBFCDF50==";
		/// <summary>
		/// Relative folder prefix that body HTML uses to refer to pictures held in the item's
		/// Pictures collection; export replaces it with cid references and import writes it in
		/// place of MailBee's markers.
		/// </summary>
		const string TempFilePathPrefix = @"Temp_files\";
		/// <summary>
		/// Limit on the full temporary attachment path; GetAttachmentTemporaryFilePath shortens the
		/// name part when the combined path reaches it.
		/// </summary>
		const int MaxFullyQualifiedFileNameLength = 260;
		/// <summary>
		/// Extensions longer than this are truncated before the temporary file path is built.
		/// </summary>
		const int MaxFileExtensionLength = 80;

		/// <summary>
		/// Portal current at construction, used for account lookup, translations, dimension GUID
		/// lookups, attachment blocking rules and the sender portal GUID header.
		/// </summary>
		readonly OblaTec.BW2Browser.Portal portal;
		readonly SmimeHelper smimeHelper;

		protected static readonly TraceSource Trace = new TraceSource("Connectivity.Mime");

		/// <summary>
		/// Requires a current portal instance; each attachment later gets its own timestamped
		/// subfolder under this working folder.
		/// </summary>
		public EmailConverter()
		{
			portal = OblaTec.BW2Browser.Portal.CurrentInstance;
			WorkingFolder = Path.Combine(portal.Application.StartupPath, "Temp\\EmlConv");
			smimeHelper = new SmimeHelper(portal);
		}

		/// <summary>
		/// When set, imported HTML bodies pass through MailBee's safe-HTML rules, and if that fails
		/// the body is replaced by the HTML-encoded plain text.
		/// </summary>
		public bool RemoveUnsafeHml { get; set; }

		/// <summary>
		/// When set, a failure to save or register an imported attachment throws instead of being
		/// traced and recorded as an action history entry on the item.
		/// </summary>
		public bool ThrowOnAttachmentError { get; set; }

		/// <summary>
		/// Any of AddSenderName, AddVisitCard or ShouldProcessSmime makes export look up the sender
		/// account; AddSenderName also runs the international address rewrite.
		/// </summary>
		public bool AddSenderName { get; set; }
		public bool AddVisitCard { get; set; }
		public bool ShouldProcessSmime { get; set; }
		/// <summary>
		/// Only used by the CalendarEmail export path.
		/// </summary>
		public bool AddiCalAttachment { get; set; }
		/// <summary>
		/// Chooses between copying linked document links as attachments and only filling the
		/// existing attachment list before export.
		/// </summary>
		public bool CopyLinkedDocumentLinkAsAttachments { get; set; }
		public string WorkingFolder { get; private set; }

		/// <summary>
		/// When set, export adds the portal-specific headers that ApplyPrimeHeaders reads back on
		/// import; the sender portal GUID header is added regardless.
		/// </summary>
		public bool AddPrimeHeaders { get; set; }

		/// <summary>
		/// Parses the raw MIME and delegates to the explicit interface method, which checks builder
		/// and storage and returns the saved item's GUID.
		/// </summary>
		public string ConvertToBusinessItemAndSave(IEmailBuilder builder, IConverterPortalStorage storage, byte[] mimeContentContent, long emailAccountId)
		{
			if (mimeContentContent == null) throw new ArgumentNullException("mimeContentContent");

			var message = new MailMessage();
			message.LoadMessage(mimeContentContent);
			return ((IMailBeeConverter)this).ConvertToBusinessItemAndSave(message, storage, builder, emailAccountId);
		}

		/// <summary>
		/// The iCal attachment is added before ProcessSmime, so signing and encryption cover it.
		/// </summary>
		MailMessage IMailBeeConverter.ConvertToMailMessage(CalendarEmail email)
		{
			var r = ConvertToMailMessage(email);
			if (AddiCalAttachment)
			{
				var messageConverter = new CalendarConverter();
				messageConverter.AddiCalAttachment(email, r.Message);
			}
			return ProcessSmime(r.Message, email, r.SenderEmailAccount);
		}

		MailMessage IMailBeeConverter.ConvertToMailMessage(Email email)
		{
			var r = ConvertToMailMessage(email);
			return ProcessSmime(r.Message, email, r.SenderEmailAccount);
		}

		/// <summary>
		/// Builds the unsigned message and also returns the sender account, so the caller can pass
		/// its id to signing without a second lookup.
		/// </summary>
		private (MailMessage Message, PortalEmailAccount SenderEmailAccount) ConvertToMailMessage(Email email)
		{
			var message = new MailMessage();

			// remove default setting specific to MailBee, see http://www.afterlogic.com/board/viewtopic.php?id=765
			if (message.Headers.Exists("X-Mailer"))
			{
				message.Headers.Remove("X-Mailer");
			}

			// Reusing the stored UID as Message-ID keeps the same identifier when an item is
			// exported again; SetMessageId stores it on import without angle brackets.
			var messageId = email.Properties["Activity_UID"].ValueAsString;
			if (!string.IsNullOrEmpty(messageId))
				message.MessageID = messageId;

			PortalEmailAccount senderEmailAccount = null;
			// A lookup failure is only traced; conversion continues with a null account, and every
			// account-based step then falls back or does nothing.
			if (AddSenderName || AddVisitCard || ShouldProcessSmime)
			{
				try
				{
					senderEmailAccount = this.GetSenderEmailAccount(email);
				}
				catch (Exception ex)
				{
					Trace.Error1(ex, "Failed to retrieve sender email account");
				}
			}

			var from = email.Properties["Activity_From"].ValueAsString;
			// The account's display name replaces the raw From string only when an account was
			// found, it has a name and AddSenderName is set.
			if (senderEmailAccount == null || string.IsNullOrEmpty(senderEmailAccount.Name) || !AddSenderName)
			{
				// sets the field EmailAdress, EmailRealName is not set at all
				message.From.AsString = from;
			}
			else
			{
				// overrides fiels EmailAddress and EmailRealName
				message.From.Email = senderEmailAccount.Email;
				message.From.DisplayName = senderEmailAccount.Name;
			}

			message.To.AsString = email.Properties["Activity_To"].ValueAsString;
			message.Cc.AsString = email.Properties["Runtime_Cc"].ValueAsString;
			message.Bcc.AsString = email.Properties["Runtime_Bcc"].ValueAsString;

			if (AddSenderName) this.FixInternationalEmailAddresses(message);

			// A dimension matching none of the four non-normal priorities leaves MailBee's
			// defaults in place.
			this.SetPriority(message, email.Properties["Activity_Priority_Dimension_ID"].ValueAsInt64);

			// The read receipt is requested back to the item's From string, not to the account
			// address used above.
			if (email.Properties["Activity3_RequiresMDN"].ValueAsBoolean)
				message.ConfirmRead = @from;

			if (email.Properties["Activity3_DeliverAsPrivate"].ValueAsBoolean)
			{
				message.Headers.Add(PrimeHeaders.DeliverAsPrivate, true.ToString(), true);
				message.Sensitivity = MailSensitivity.Private;
			}

			var threadTopic = email.Properties["Activity_TID"].ValueAsString;
			if (!String.IsNullOrEmpty(threadTopic))
				message.Headers.Add("thread-topic", threadTopic, true);

			var inReplyTo = email.MailHeaderInReplyTo;
			if (!String.IsNullOrEmpty(inReplyTo))
				message.Headers.Add("in-reply-to", inReplyTo, true);

			var references = email.MailHeaderReferences;
			if (!String.IsNullOrEmpty(references))
				message.Headers.Add("references", references, true);

			var autoGenerated = email.MainHeaderAutoGenerated;
			if (!String.IsNullOrEmpty(autoGenerated))
				message.Headers.Add("auto-submitted", autoGenerated, true);

			// Pictures are added as inline attachments here, before the document attachments
			// below.
			SetBodyFromPortalEmail(message, email);

			message.Charset = "utf-8";

			message.EncodeAllHeaders(Encoding.UTF8, HeaderEncodingOptions.None);

			message.Subject = email.Properties["Activity_Subject"].ValueAsString;

			message.Date = email.Properties["Activity_DateStart"].ValueAsDateTime;

			try
			{
				if (CopyLinkedDocumentLinkAsAttachments)
				{
					email.CopyLinkedDocumentLinkAsAttachments();
				}
				else
				{
					email.Attachments.Fill();
				}
			}
			catch (Exception ex)
			{
				Trace.Error1(ex, "Failed to load Attachments");
				throw new InvalidOperationException(string.Format("Failed to load Attachments: [{0}]", ex.Message));
			}

			// Each document is named Name plus Extension and its MIME type is derived from that
			// name; a document with null content aborts the conversion.
			for (var i = 0; i < email.Attachments.Count; i++)
			{
				var doc = email.Attachments[i];
				var fn = doc.Name + doc.Extension;
				var bytes = doc.GetBytes();
				if (bytes == null)
				{
					throw new FileNotFoundException("File " + fn + " has null content");
				}
				var mimeType = MimeMapping.GetMimeMapping(fn);

				message.Attachments.Add(bytes, fn, null, mimeType, null, NewAttachmentOptions.None, MailTransferEncoding.None);
			}

			message.Headers.Add(PrimeHeaders.SenderPortalGuid, portal.GUID, true);

			if (AddPrimeHeaders)
			{
				this.AddPrimeCustomHeaders(message, email);
			}

			// Runs after the in-reply-to header is added, because AttachVisitCard picks the reply
			// card when that header exists.
			this.AttachVisitCard(message, senderEmailAccount);

			return (message, senderEmailAccount);
		}

		/// <summary>
		/// Signing runs before encryption, so the encrypted message contains the signed one; a
		/// missing sender account passes a null id to signing.
		/// </summary>
		private MailMessage ProcessSmime(MailMessage message, Email email, PortalEmailAccount senderEmailAccount)
		{
			if (!ShouldProcessSmime) return message;

			if (email.ShouldSign)
			{
				message = this.smimeHelper.Sign(message, senderEmailAccount?.Id);
			}

			if (email.ShouldEncrypt)
			{
				message = this.smimeHelper.Encrypt(message);
			}
			return message;
		}

		/// <summary>
		/// Each To, Cc and Bcc address is passed to the helper with an empty name, and only the new
		/// email string from the callback is written back; the new name is ignored.
		/// </summary>
		private void FixInternationalEmailAddresses(MailMessage message)
		{
			foreach (var addresses in new [] { message.To, message.Cc, message.Bcc })
			{
				if (addresses == null) continue;

				for (var index = 0; index < addresses.Count; index++)
				{
					var k = addresses[index];
					InternationalAddressHelper.FixInternationalEmailAddress(string.Empty, k.AsString, (newName, newEmail) =>
					{
						k.AsString = newEmail;
					});
				}
			}
		}

		/// <summary>
		/// The reply visit card is used when the message has an in-reply-to header, the normal one
		/// otherwise; an id of 0 means no card is attached.
		/// </summary>
		private void AttachVisitCard(MailMessage message, PortalEmailAccount senderEmailAccount)
		{
			if (!this.AddVisitCard) return;

			if (senderEmailAccount == null) return;

			long visitCardId;
			if (message.Headers.Exists("in-reply-to"))
			{
				visitCardId = senderEmailAccount.ReplyVisitCardId;
			}
			else
			{
				visitCardId = senderEmailAccount.VisitCardId;
			}

			if (visitCardId != 0)
			{
				var messageConverter = new VisitCardConverter();
				messageConverter.AddVcfAttachment(visitCardId, message);
			}
		}
		/// <summary>
		/// Opens the item read-only, runs the full interface conversion including S/MIME, and
		/// closes the item even when conversion throws.
		/// </summary>
		MailMessage IMailBeeConverter.ConvertToMailMessage(long primeEmailId)
		{
			Email email = null;
			try
			{
				email = portal.OpenItem(primeEmailId, BusinessItem.OpenStyle.OpenReadOnly, null) as Email;
				return ((IMailBeeConverter)this).ConvertToMailMessage(email);
			}
			finally
			{
				if (email != null) email.Close();
			}
		}

		/// <summary>
		/// Only outbox and sent emails may be looked up; other icons throw with the icon's caption.
		/// Returns the portal account whose address equals the From value, or null when From is
		/// empty or matches no account.
		/// </summary>
		private PortalEmailAccount GetSenderEmailAccount(Email biEmail)
		{
			long iconDimensionId = biEmail.Properties["Activity_Icon_Dimension_ID"].ValueAsInt64;
			if (iconDimensionId != Constants.Activities.Dimensions.EmailIconOutbox.Id
				&& iconDimensionId != Constants.Activities.Dimensions.EmailIconSent.Id)
			{
				throw new InvalidOperationException(string.Format("Sender email account information should be loaded only for emails in outbox. Wrong icon id: [{0}]", this.portal.Cache.GetItemTextMedium(iconDimensionId)));
			}

			var senderEmail = biEmail.Properties["Activity_From"].ValueAsString;
			if (!string.IsNullOrEmpty(senderEmail))
			{
				var accs = PortalEmailAccounts.Load(portal);
				if (accs.Contains(senderEmail))
				{
					return accs.GetByEmail(senderEmail);
				}
			}
			return null;
		}

		/// <summary>
		/// The Pictures dictionary is copied, so images extracted from the body are added to the
		/// copy and the item's own collection is not modified here.
		/// </summary>
		private void SetBodyFromPortalEmail(MailMessage message, Email biEmail)
		{
			var bodyHtml = biEmail.Properties["Activity_Remarks"].ValueAsString;

			var pictures = new Dictionary<string, byte[]>(biEmail.Pictures);
			bodyHtml = HtmlHelper.ExtractEmbeddedImages(bodyHtml, pictures);

			if (pictures.Count > 0)
			{
				// replace file names with cid identifiers

				var cidMap = new Dictionary<string, string>();
				// Each picture gets a cid made of one GUID in "N" format, an underscore and a
				// running counter starting at 1, so cids are unique within the message.
				var cidPattern = string.Format("{0:N}_", Guid.NewGuid());
				var cidNumber = 0;
				foreach (var picture in pictures)
				{
					var cid = cidPattern + (++cidNumber);
					var fileName = picture.Key;
					// Map keys carry the "Temp_files\" prefix because that is how the body refers
					// to pictures.
					cidMap.Add(TempFilePathPrefix + fileName, cid);
					message.Attachments.Add(picture.Value, fileName, cid, MimeMapping.GetMimeMapping(fileName),
						null, NewAttachmentOptions.Inline, MailTransferEncoding.Base64);
				}
				bodyHtml = ConvertInlineAttachmentFileNamesToCid(bodyHtml, cidMap);
			}

			// A plain-text alternative is generated from the HTML only when the message has no
			// plain part, keeping link URLs.
			message.Builder.HtmlToPlainMode = HtmlToPlainAutoConvert.IfNoPlain;
			message.Builder.HtmlToPlainOptions = HtmlToPlainConvertOptions.UseLinkURLs;

			message.BodyHtmlText = bodyHtml;
		}

		/// <summary>
		/// Walks each occurrence of the "Temp_files\" prefix; the first map key that matches the
		/// text at that point is replaced by "cid:" plus its id, otherwise the prefix is copied and
		/// scanning resumes after it. For example, with the key "Temp_files\a.png" mapped to "x_1",
		/// src="Temp_files\a.png" becomes src="cid:x_1".
		/// </summary>
		private string ConvertInlineAttachmentFileNamesToCid(string html, IDictionary<string, string> inlineAttachmentFileNames)
		{
			if (inlineAttachmentFileNames.Count == 0) return html;

			var sb = new StringBuilder();

			var index = 0;
			var areaIndex = html.IndexOf(TempFilePathPrefix);
			while (areaIndex >= 0)
			{
				sb.Append(html.Substring(index, areaIndex - index));

				// Find inline attachment
				string matchingFileName = null;
				foreach (var fileName in inlineAttachmentFileNames.Keys)
				{
					if (String.Compare(html, areaIndex, fileName, 0, fileName.Length) == 0)
					{
						matchingFileName = fileName;
						break;
					}
				}

				if (matchingFileName != null)
				{
					index = areaIndex + matchingFileName.Length;
					sb.Append("cid:").Append(inlineAttachmentFileNames[matchingFileName]);
				}
				else
				{
					index = areaIndex + TempFilePathPrefix.Length;
					sb.Append(TempFilePathPrefix);
				}

				areaIndex = html.IndexOf(TempFilePathPrefix, index);
			}
			sb.Append(html.Substring(index, html.Length - index));
			return sb.ToString();
		}

		/// <summary>
		/// Dimension ids are written as item GUIDs, and the start date uses the same "yyyyMMdd
		/// HHmmss" format that ApplyPrimeHeaders parses.
		/// </summary>
		private void AddPrimeCustomHeaders(MailMessage message, Email biEmail)
		{
			var date = biEmail.Properties["Activity_DateStart"].ValueAsDateTime;
			message.Date = date;

			var iconDimensionId = biEmail.Properties["Activity_Icon_Dimension_ID"].ValueAsInt64;
			message.Headers.Add(PrimeHeaders.IconDimensionId, this.portal.GetItemGUIDbyID(iconDimensionId), true);
			message.Headers.Add(PrimeHeaders.FlagDimensionId, this.portal.GetItemGUIDbyID(biEmail.Properties["Activity_Flag_Dimension_ID"].ValueAsInt64), true);
			message.Headers.Add(PrimeHeaders.StatusDimensionId, this.portal.GetItemGUIDbyID(biEmail.Properties["Activity_Status_Dimension_ID"].ValueAsInt64), true);
			message.Headers.Add(PrimeHeaders.Keywords, biEmail.Properties["Activity_Keywords"].ValueAsString, true);
			message.Headers.Add(PrimeHeaders.DateStart, date.ToString("yyyyMMdd HHmmss"), true);

			// The received-by account id is written as a Sender header when set, and the From
			// address is added as another Sender header for any icon other than inbox, forwarded
			// or replied, so one message can carry both.
			var senderEmailAccountId = biEmail.Properties["Activity_ReceivedBy_EmailAccount_ID"].ValueAsInt64;
			if (senderEmailAccountId != 0)
			{
				message.Headers.Add(PrimeHeaders.Sender, senderEmailAccountId.ToString(), true);
			}

			if (iconDimensionId != Constants.Activities.Dimensions.EmailIconInbox.Id
				&& iconDimensionId != Constants.Activities.Dimensions.EmailIconForwarded.Id
				&& iconDimensionId != Constants.Activities.Dimensions.EmailIconReplied.Id)
			{
				message.Headers.Add(PrimeHeaders.Sender, biEmail.Properties["Activity_From"].ValueAsString, true);
			}
		}

		/// <summary>
		/// Each ConvertToBytes overload returns the raw MIME of the full interface conversion,
		/// S/MIME included.
		/// </summary>
		public byte[] ConvertToBytes(long primeEmailId)
		{
			return ((IMailBeeConverter)this).ConvertToMailMessage(primeEmailId).GetMessageRawData();
		}

		public byte[] ConvertToBytes(Email email)
		{
			return ((IMailBeeConverter)this).ConvertToMailMessage(email).GetMessageRawData();
		}

		public byte[] ConvertToBytes(CalendarEmail email)
		{
			return ((IMailBeeConverter)this).ConvertToMailMessage(email).GetMessageRawData();
		}

		/// <summary>
		/// Import path. Parser options are set before any body access, the message may be replaced
		/// by its decrypted form, and the builder receives the final message. The item is filled
		/// and saved, then attachments are created against it, and the item is closed in the
		/// finally block whatever happens.
		/// </summary>
		string IMailBeeConverter.ConvertToBusinessItemAndSave(MailMessage message, IConverterPortalStorage storage, IEmailBuilder builder, long emailAccountId)
		{
			message.Parser.HtmlToPlainMode = HtmlToPlainAutoConvert.IfNoPlain;
			message.Parser.HtmlToPlainOptions = HtmlToPlainConvertOptions.UseLinkURLs;

			if (builder == null) throw new ArgumentNullException("builder");
			if (storage == null) throw new ArgumentNullException("storage");

			var decryptionResult = this.ShouldProcessSmime ? this.smimeHelper.DecryptAndVerify(message, emailAccountId) : new DecryptionResult(message);
			// From here on only the decrypted message is used, so headers, body and attachments
			// come from the inner content.
			message = decryptionResult.Message;

			((IMailBeeBuilder)builder).SetMessage(message);

			Nortavex.Business.CRM.Activity.Email biEmail = null;
			try
			{
				biEmail = builder.CreateBusinessItem();

				this.SetSubject(biEmail, message.Subject);

				this.SetPriority(biEmail, message.Importance);

				if (decryptionResult.CertificateData != null)
				{
					biEmail.Properties["Activity3_Verification_EmailCertificate_ID"].Value = decryptionResult.CertificateData.Id;
					// if GAL contact is missing or key is not active import public key
					if (!decryptionResult.CertificateData.Active)
					{
						biEmail.HasPublicKeyToImport = true;
					}
				}

				if (!String.IsNullOrEmpty(message.ConfirmRead))
				{
					biEmail.Properties["Activity3_MDNResponseStatus"].Value = 1;
				}

				// Only portal-specific headers are collected; if a name repeats, the last value
				// wins.
				var headers = new Dictionary<string, string>();
				foreach (MailBee.Mime.Header header in message.Headers)
				{
					if (PrimeHeaders.IsPrimeHeader(header.Name))
					{
						headers[header.Name] = header.Value;
					}
				}
				ApplyPrimeHeaders(biEmail, headers);

				SetThreadId(biEmail, message);

				biEmail.Properties["Activity_Headers"].Value = GetEmailHeaderAsString(message);

				SetMessageId(biEmail, message);

				biEmail.Properties["Activity_From"].ListStrict = false;
				biEmail.Properties["Activity_From"].TruncateAndAssign(message.From != null ? message.From.Email : null, "...");
				biEmail.Properties["Activity_To"].TruncateAndAssign(GetEmailAddressesAsString(message.To), "...");
				biEmail.Properties["Runtime_Cc"].TruncateAndAssign(GetEmailAddressesAsString(message.Cc), "...");
				biEmail.Properties["Runtime_Bcc"].TruncateAndAssign(GetEmailAddressesAsString(message.Bcc), "...");

				biEmail.Properties["Activity3_Signature"].Value = decryptionResult.SignatureStatus;
				biEmail.Properties["Activity3_Decrypted"].Value = decryptionResult.DecryptionStatus;

				// SetBody runs before FilterAttachments, so inline attachments used by the body
				// are already known when attachments are filtered.
				this.SetBody(biEmail, message);

				builder.BeforeSaveBusinessItem(biEmail);

				// FilterAttachments is lazy; ToArray runs it before the save, so keywords for
				// blocked attachments are stored with the item.
				var attachments = this.FilterAttachments(biEmail, message).ToArray();

				storage.SaveToDBScript(biEmail);
				builder.AfterSaveBusinessItem(biEmail);

				// Attachments are created after the save, since storage needs the item, or a
				// ResolveID for it, to attach documents to.
				var documentOwnerId = GetEmailOwnerId(biEmail);
				this.CreateAttachments(biEmail, attachments, message, storage, documentOwnerId);
				builder.AfterSaveAttachments(biEmail);

				storage.CloseToDBScript(biEmail);

				return biEmail.GUID;
			}
			finally
			{
				OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(biEmail);
			}
		}

		/// <summary>
		/// Rebuilds only the body and attachments of an existing item; subject, addresses and
		/// headers are left as they are and the item is not saved here.
		/// </summary>
		public void RestoreToBusinessItem(MailMessage message, IConverterPortalStorage storage, Nortavex.Business.CRM.Activity.Email email)
		{
			if (message == null) throw new ArgumentNullException("message");
			if (storage == null) throw new ArgumentNullException("storage");
			if (email == null) throw new ArgumentNullException("email");

			this.SetBody(email, message);
			var attachments = this.FilterAttachments(email, message).ToArray();
			var documentOwnerId = this.GetEmailOwnerId(email);
			this.CreateAttachments(email, attachments, message, storage, documentOwnerId);
		}

		string GetEmailAddressesAsString(EmailAddressCollection addresses)
		{
			if (addresses == null || addresses.Count == 0) return null;

			var sb = new StringBuilder();
			for (var i = 0; i < addresses.Count; i++)
			{
				if (i > 0) sb.Append("; ");
				sb.Append(addresses[i].Email);
			}
			return sb.ToString();
		}

		/// <summary>
		/// (Re)creates trace of email message receiving for debug purposes
		/// </summary>
		/// <param name="message">Email message</param>
		/// <returns></returns>
		string GetEmailHeaderAsString(MailMessage message)
		{
			// Header names are lower-cased and unnamed headers dropped. A synthetic
			// received-history entry joins all received values, and the list is sorted by name
			// with one "urn:schemas:mailheader:name=value" line per header.
			var headers = message.Headers.Cast<Header>()
				.Where(x => !String.IsNullOrEmpty(x.Name))
				.Select(x => new { Name = x.Name.ToLower(CultureInfo.InvariantCulture), Value = x.Value })
				.ToList();

			headers.Add(new 
			{
				Name = "received-history",
				Value = String.Join("; ", headers.Where(x => String.CompareOrdinal(x.Name, "received") == 0).Select(x => x.Value))
			});

			var sb = new StringBuilder();
			foreach (var header in headers.OrderBy(x => x.Name))
			{
				sb.Append("urn:schemas:mailheader:").Append(header.Name).Append("=").Append(header.Value).AppendLine();
			}
			return sb.ToString();
		}

		/// <summary>
		/// Normalized email message ID
		/// </summary>
		public void SetMessageId(Nortavex.Business.CRM.Activity.Email biEmail, MailMessage message)
		{
			var messageId = message.MessageID;
			if (!String.IsNullOrEmpty(messageId))
			{
				// Removes every leading '<' and trailing '>', so "<abc@host>" is stored as
				// "abc@host".
				messageId = messageId.TrimStart('<').TrimEnd('>');
			}
			biEmail.Properties["Activity_UID"].TruncateAndAssign(messageId, "...");
		}

		/// <summary>
		/// Maps MailBee priority to the portal's five priority dimensions; Normal and any other
		/// value map to the normal dimension.
		/// </summary>
		void SetPriority(BusinessItem biEmail, MailPriority value)
		{
			long dimensionId;
			switch (value)
			{
				case MailPriority.Highest:
					dimensionId = Constants.Common.Dimensions.PriorityVeryHigh.Id;
					break;
				case MailPriority.High:
					dimensionId = Constants.Common.Dimensions.PriorityHigh.Id;
					break;
				case MailPriority.Low:
					dimensionId = Constants.Common.Dimensions.PriorityLow.Id;
					break;
				case MailPriority.Lowest:
					dimensionId = Constants.Common.Dimensions.PriorityVeryLow.Id;
					break;
				default:
					dimensionId = Constants.Common.Dimensions.PriorityNormal.Id;
					break;
			}
			biEmail.Properties["Activity_Priority_Dimension_ID"].Value = dimensionId;
		}

		/// <summary>
		/// Sets both Importance and Priority; the normal dimension and any unknown id leave the
		/// message unchanged.
		/// </summary>
		void SetPriority(MailMessage message, long dimensionId)
		{
			if (dimensionId == Constants.Common.Dimensions.PriorityVeryHigh.Id)
			{
				message.Importance = MailPriority.Highest;
				message.Priority = MailPriority.Highest;
			}
			else if (dimensionId == Constants.Common.Dimensions.PriorityHigh.Id)
			{
				message.Importance = MailPriority.High;
				message.Priority = MailPriority.High;
			}
			else if (dimensionId == Constants.Common.Dimensions.PriorityLow.Id)
			{
				message.Importance = MailPriority.Low;
				message.Priority = MailPriority.Low;
			}
			else if (dimensionId == Constants.Common.Dimensions.PriorityVeryLow.Id)
			{
				message.Importance = MailPriority.Lowest;
				message.Priority = MailPriority.Lowest;
			}
		}

		void SetSubject(BusinessItem biEmail, string value)
		{
			// An empty subject is stored as a single space.
			var subject = Convert.ToString(string.IsNullOrEmpty(value) ? " " : value);
			biEmail.Properties["Activity_Subject"].TruncateAndAssign(subject, "...");
		}

		/// <summary>
		/// Thread id is the first not empty value of three headers in the row thread-topic, normalizedsubject, thread-index
		/// </summary>
		/// <param name="biEmail"></param>
		/// <param name="message"></param>
		void SetThreadId(BusinessItem biEmail, MailMessage message)
		{
			var value = message.Headers["thread-topic"];
			if (string.IsNullOrEmpty(value))
			{
				value = message.Headers["thread-topic"];
			}
			if (string.IsNullOrEmpty(value))
			{
				value = message.Headers["normalizedsubject"];
			}
			if (string.IsNullOrEmpty(value))
			{
				value = Convert.ToString(message.Headers["thread-index"]);
			}

			// Whichever header value was chosen has its prefixes removed through the portal before
			// it is stored.
			value = OblaTec.BusinessSuite.Common.StringFunctions.RemovePrefixes(biEmail.Portal, value);

			biEmail.Properties["Activity_TID"].TruncateAndAssign(value, "...");
		}

		/// <summary>
		/// A missing flag header stores null and missing keywords store an empty string. The start
		/// date changes only when the header parses in the exact export format; a parse failure is
		/// logged and the date is kept.
		/// </summary>
		void ApplyPrimeHeaders(BusinessItem biEmail, IDictionary<string, string> headers)
		{
			SetPropertyValueFromPrimeHeaders(biEmail, headers, PrimeHeaders.FlagDimensionId, "Activity_Flag_Dimension_ID", null);
			SetPropertyValueFromPrimeHeaders(biEmail, headers, PrimeHeaders.Keywords, "Activity_Keywords", string.Empty);

			if (headers.ContainsKey(PrimeHeaders.DateStart))
			{
				var value = headers[PrimeHeaders.DateStart];
				if (value != null)
				{
					try
					{
						biEmail.Properties["Activity_DateStart"].Value = DateTime.ParseExact(value, "yyyyMMdd HHmmss", CultureInfo.InvariantCulture);
					}
					catch
					{
						Trace.Warning1("Failed to parse email start date from the header");
					}
				}
			}
		}

		/// <summary>
		/// A missing header or an empty value falls back to the default; if assigning fails for any
		/// reason, the default is assigned instead.
		/// </summary>
		void SetPropertyValueFromPrimeHeaders(BusinessItem biEmail, IDictionary<string, string> headers, string headerName, string propertyName, string defaultValue)
		{
			string value = defaultValue;
			try
			{
				// If the header is present, use its value
				if (headers.ContainsKey(headerName))
				{
					value = headers[headerName];
					if (string.IsNullOrEmpty(value))
					{
						value = defaultValue;
					}
				}

				biEmail.Properties[propertyName].TruncateAndAssign(value, "...");
			}
			catch
			{
				// In case of error, set value to the default one
				biEmail.Properties[propertyName].TruncateAndAssign(defaultValue, "...");
			}
		}

		/// <summary>
		/// Filter attachments removes unsafe and unallowed attachments
		/// </summary>
		/// <param name="biEmail">Email into which attachments are being imported</param>
		/// <param name="message">Message containing the attachments</param>
		IEnumerable<Attachment> FilterAttachments(BusinessItem biEmail, MailMessage message)
		{
			foreach (MailBee.Mime.Attachment attachment in message.Attachments)
			{
				if (String.IsNullOrEmpty(attachment.SavedAs) || !attachment.IsInline)
				{
					if (!this.AllowAttachment(attachment.Filename, attachment.ContentType, attachment.Size))
					{
						var value = this.portal.Translation.GetFieldCurrentCaption("AttachmentBlocked") + " " + attachment.Filename;
						AddKeyword(biEmail, value);
						continue;
					}
					yield return attachment;
				}
			}
		}

		/// <summary>
		/// Create attachments
		/// </summary>
		/// <param name="biEmail">Email to which attachments are being added</param>
		/// <param name="attachments">List of attachments</param>
		/// <param name="message">Email message containing the attachments</param>
		/// <param name="storage">Storage to be used</param>
		/// <param name="documentOwnerId">Owner of the created documents</param>
		void CreateAttachments(BusinessItem biEmail, IEnumerable<Attachment> attachments, MailMessage message,
			IConverterPortalStorage storage, long documentOwnerId)
		{
			foreach (var attachment in attachments)
			{
				if (attachment.IsInline)
				{
					Trace.TraceEvent(TraceEventType.Information, 0, "Inline attachment [{0}] has not been embedded", attachment.Name);
				}
				this.CreateAttachment(attachment.Filename, biEmail, message.Subject, storage, documentOwnerId, filePath =>
				{
					try
					{
						return attachment.Save(filePath, true);
					}
					catch (Exception ex)
					{
						Trace.Error1(ex, "Failed to save attachment [" + attachment.Filename + "] for message [" + message.Subject + "]");
						return false;
					}
				});
			}

			foreach (TextBodyPart part in message.BodyParts)
			{
				if (part.IsICalendar)
				{
					this.CreateAttachment("iCalendar.ics", biEmail, message.Subject, storage, documentOwnerId, filePath =>
					{
						try
						{
							File.WriteAllText(filePath, part.Text, Encoding.UTF8);
							return true;
						}
						catch (Exception ex)
						{
							Trace.Error1(ex, "Failed to save calendar body part as attachment for message [" + message.Subject + "]");
							return false;
						}
					});
				}
			}
		}

		/// <summary>
		/// Uses a fresh folder per call, named by the current time to milliseconds, and deletes it
		/// afterwards; a failed deletion is only logged.
		/// </summary>
		void CreateAttachment(string filename, BusinessItem biEmail, string subject,
			IConverterPortalStorage storage, long documentOwnerId, Func<string, bool> saveAttachment)
		{
			// Generate temporary directory where attachment will be stored
			var tempAttachmentDirectory = Path.Combine(WorkingFolder, DateTime.Now.ToString("yyyyMMddHHmmssfff"));
			try
			{
				Directory.CreateDirectory(tempAttachmentDirectory);

				// Generate temporary file path and save attachment there
				var tempFilePath = this.GetAttachmentTemporaryFilePath(tempAttachmentDirectory, filename);

			    if (saveAttachment.Invoke(tempFilePath))
			    {
					// Attach saved file to email
			        var emailId = biEmail.ID == 0 ? (object) new ResolveID(biEmail.UniqueId) : biEmail.ID;
			        try
			        {
                        storage.CreateAttachment(emailId, tempFilePath, documentOwnerId, null, null);
			        }
			        catch (Exception ex)
			        {
			            if (ThrowOnAttachmentError) throw;
			            Trace.Error1(ex, "Failed to create attachment [" + filename + "] for email [" + subject + "]");
			            storage.AddActionHistoryEntry(biEmail.GUID, "EMailAttachmentImportWarning");
			        }
			    }
			    else
			    {
			        var message = "Failed to create attachment [" + filename + "] for email [" + subject + "]";
			        if (ThrowOnAttachmentError)
			        {
			            throw new InvalidOperationException(message);
			        }
			        Trace.Error1(message);
			        storage.AddActionHistoryEntry(biEmail.GUID, "EMailAttachmentImportWarning");
			    }
			}
			finally
			{
				try
				{
					if (Directory.Exists(tempAttachmentDirectory))
					{
						Directory.Delete(tempAttachmentDirectory, true);
					}
				}
				catch (Exception ex)
				{
					Trace.Warning1("Failed to delete temporary files after saving email attachments: {0}", ex.Message);
				}
			}
		}

		/// <summary>
		/// Missing names become "noname", so ".txt" gives "noname.txt". When the path reaches the
		/// limit the name is cut by the excess plus one: a 270-character path with a 50-character
		/// name keeps 39 characters and ends at 259.
		/// </summary>
		private string GetAttachmentTemporaryFilePath(string tempAttachmentDirectory, string attachmentFileName)
		{
			var name = Path.GetFileNameWithoutExtension(attachmentFileName);
			var extension = Path.GetExtension(attachmentFileName);
			if (extension == null) extension = string.Empty;
			if (extension.Length > MaxFileExtensionLength)
			{
				Trace.Warning1(string.Format("Attachment file extension {0} is longer than {1}. Truncating....", extension, MaxFileExtensionLength));
				extension = extension.TruncateTo(MaxFileExtensionLength);
			}

			// Make sure that file has name
			if (string.IsNullOrEmpty(name))
			{
				name = "noname";
			}

			attachmentFileName = name + extension;

			var tempFilePath = Path.Combine(tempAttachmentDirectory, attachmentFileName);

			// validate file name length
			if (tempFilePath.Length >= MaxFullyQualifiedFileNameLength)
			{
				Trace.Warning1(string.Format("Attachment file path {0} is longer than {1}. Truncating....", tempFilePath, MaxFullyQualifiedFileNameLength));
				name = name.TruncateTo(name.Length - (tempFilePath.Length - MaxFullyQualifiedFileNameLength) - 1) + extension;
				tempFilePath = Path.Combine(tempAttachmentDirectory, name);
			}

			return tempFilePath;
		}

		/// <summary>
		/// Uses the assigned person, otherwise the personnel id of the assigned team looked up in
		/// SQL; any failure, or neither being set, yields 0.
		/// </summary>
		long GetEmailOwnerId(BusinessItem biEmail)
		{
			var id = Convert.ToInt64(biEmail.Properties["Activity_AssignedTo_Personnel_ID"].Value);
			try
			{
				if (id == 0)
				{
					id = Convert.ToInt64(biEmail.Properties["Activity_AssignedTo_Team_ID"].Value);
					if (id != 0)
					{
						id = Convert.ToInt64(biEmail.Portal.GetSQLValue("SELECT Team_Personnel_ID FROM terpTeams WHERE Team_ID = " + id));
					}
				}
			}
			catch
			{
				id = 0;
			}
			return id;
		}

		/// <summary>
		/// A TNEF warning is recorded only for items without an ID. Messages with no HTML body
		/// first try RTF from TNEF, stored without wrapping, then MailBee's plain-to-HTML
		/// conversion; an empty result leaves the remarks untouched.
		/// </summary>
		void SetBody(BusinessItem biEmail, MailMessage message)
		{
			var hasTnef = this.HasTnefAttachments(message);
			if (hasTnef && biEmail.ID == 0)
			{
				// Inform the user about complicated email
				AddTnefWarning((Email)biEmail);
			}

			var html = message.GetHtmlAndRelatedFilesInMemory(EmailConverter.VirtualPathPrefix);
			if (!String.IsNullOrEmpty(html))
			{
				html = ProcessInlineAttachments((Email)biEmail, message, html);

				if (this.RemoveUnsafeHml && !TryRemoveUnsafeHml(ref html))
				{
					AddInsecureHtmlWarning((Email)biEmail);
					html = HttpUtility.HtmlEncode(message.BodyPlainText);
				}

				html = AddEnclosingHtmlElement(html);

				biEmail.Properties["Activity_Remarks"].Value = html;
			}
			else
			{
				if (hasTnef)
				{
					// Try to extract HTML from RTF body
					html = ExtractHtmlFromTnef(message);
					if (!string.IsNullOrEmpty(html))
					{
						biEmail.Properties["Activity_Remarks"].Value = html;

						return;
					}
				}

				message.Parser.PlainToHtmlMode = PlainToHtmlAutoConvert.IfNoHtml;
				message.Parser.Apply();
				html = message.BodyHtmlText;
				html = AddEnclosingHtmlElement(html);
				if (!String.IsNullOrEmpty(html))
				{
					biEmail.Properties["Activity_Remarks"].Value = html;
				}
			}
		}

		/// <summary>
		/// On any exception the html is left unchanged and false is returned, so the caller falls
		/// back to plain text.
		/// </summary>
		bool TryRemoveUnsafeHml(ref string html)
		{
			try
			{
				var processor = new Processor();
				processor.Dom.OuterHtml = html;
				var ruleSet = RuleSet.GetSafeHtmlRules();
				html = processor.Dom.ProcessToString(ruleSet, null);
				return true;
			}
			catch (Exception ex)
			{
				Trace.Error1(ex, "Failed to remove unsafe html. Email html body will be removed.");
				return false;
			}
		}

		/// <summary>
		/// Each saved attachment's picture is stored under its file name, and its SavedAs value is
		/// mapped to that name for rewriting the body. Attachments whose name is already in
		/// Pictures are skipped and their body references keep the MailBee marker.
		/// </summary>
		string ProcessInlineAttachments(Email biEmail, MailMessage message, string html)
		{
			// NOTE: it's important not to throw exceptions while getting files CIDs to not block further email import

			var inlineAttachmentFileNames = new Dictionary<string, string>();

			// Use only saved attachments properties
			foreach (var attachment in message.Attachments.Cast<Attachment>())
			{
				if (!String.IsNullOrEmpty(attachment.SavedAs))
				{
					if (!attachment.IsInline)
					{
						Trace.Warning1("A non-inline attachment [" + attachment.Name + "] for message [" + message.Subject + "] has been saved for inlining as [" + attachment.SavedAs + "]");
					}
					var proposedFileName = this.CreateInlineAttachmentFileName(attachment);
					if (!biEmail.Pictures.ContainsKey(proposedFileName))
					{
						inlineAttachmentFileNames.Add(attachment.SavedAs, proposedFileName);
						biEmail.Pictures.Add(proposedFileName, attachment.GetData());
					}
					else
					{
						Trace.Warning1("Skipping duplicated inline attachment [" + attachment.Filename + "], [" + attachment.SavedAs + "]");
					}
				}
				else if (attachment.IsInline)
				{
					Trace.Verbose0("An inline attachment [" + attachment.Name + "] for message [" + message.Subject + "] has not been saved for inlining");
				}
			}

			return ConvertCidToInlineAttachmentFileNames(html, inlineAttachmentFileNames);
		}

		/// <summary>
		/// Ensures that the value has an enclosing <html> and <BODY> element.
		/// </summary>
		/// <param name="html">String to process</param>
		/// <returns></returns>
		string AddEnclosingHtmlElement(string html)
		{
			if (string.IsNullOrEmpty(html)) return html;

			var index = html.IndexOf("<html", StringComparison.InvariantCultureIgnoreCase);
			if (index >= 0)
			{
				index = html.IndexOf("<body", index, StringComparison.InvariantCultureIgnoreCase);
				if (index >= 0)
				{
					index = html.IndexOf('>', index);
					if (index >= 0)
					{
						return html;
					}
				}
			}
			return "<html><body>" + html + "</body></html>";
		}

		bool HasTnefAttachments(MailMessage message)
		{
			// Returns false for a null message or attachment list.
			return message?.Attachments?.Cast<Attachment>()?.Any(i => i.IsTnef) ?? false;
		}
		/// <summary>
		/// The first TNEF attachment that yields RTF parts wins; its last part is decoded with
		/// MailBee's default encoding and converted to HTML. Returns null when nothing is found.
		/// </summary>
		string ExtractHtmlFromTnef(MailMessage message)
		{
			foreach (Attachment att in message.Attachments)
			{
				if (att.IsTnef)
				{
					var atts = att.GetAttachmentsFromTnef(TnefExtractionOptions.Rtf);
					if (atts.Count > 0)
					{
						var attachment = atts[atts.Count - 1];
						return Nortavex.Controls.FormattedTextConverter.ConvertToHtml(MailBee.Global.DefaultEncoding.GetString(attachment.GetData()));
					}
				}
			}
			return null;
		}

		void AddTnefWarning(Email biEmail)
		{
			biEmail.AddActionHistoryEntry(0, "TNEF Warning");
		}
		void AddInsecureHtmlWarning(Email biEmail)
		{
			biEmail.AddActionHistoryEntry(0, "InsecureHtmlWarning");
		}

		// NOTE: Return file name of an attachment
		string CreateInlineAttachmentFileName(Attachment attachment)
		{
			// NOTE: If several attachments have the same file name they're considered duplicates and replaced with the same image!
			return attachment.Filename;
		}

		/// <summary>
		/// Replace CIDs with correct relative paths
		/// </summary>
		/// <param name="html">Message body</param>
		/// <param name="inlineAttachmentFileNames">Map of saved inline attachment names to file names</param>
		/// <returns>Updated message body</returns>
		string ConvertCidToInlineAttachmentFileNames(string html, IDictionary<string, string> inlineAttachmentFileNames)
		{
			if (inlineAttachmentFileNames.Count == 0) return html;

			var sb = new StringBuilder();

			var index = 0;
			var areaIndex = html.IndexOf(EmailConverter.VirtualPathPrefix);
			while (areaIndex >= 0)
			{
				sb.Append(html.Substring(index, areaIndex - index));
				index = areaIndex + EmailConverter.VirtualPathPrefix.Length;

				// Skip numbers
				for ( ; (html[index] >= '0' && html[index] <= '9'); index++);
				
				var imgFile = html.Substring(areaIndex, index - areaIndex);
				if (inlineAttachmentFileNames.ContainsKey(imgFile)) imgFile = inlineAttachmentFileNames[imgFile];
				sb.Append(EmailConverter.TempFilePathPrefix).Append(imgFile);
				
				areaIndex = html.IndexOf(EmailConverter.VirtualPathPrefix, index);
			}

			sb.Append(html.Substring(index, html.Length - index));

			return sb.ToString();
		}

		/// <summary>
		/// Only a blocking level of 1 for the file name blocks an attachment; content type and size
		/// are just logged.
		/// </summary>
		bool AllowAttachment(string fileName, string contentType, long size)
		{
			if (this.portal.Application.FileManager.BlockingLevel(fileName) == 1)
			{
				Trace.Warning1("Attachment blocked: {0}, content type {1}, size {2}", fileName, contentType, size);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Add keyword to email
		/// </summary>
		/// <param name="biEmail">Email to add the keyword to</param>
		/// <param name="value">Keyword</param>
		void AddKeyword(BusinessItem biEmail, string value)
		{
			if (string.IsNullOrEmpty(value)) return;

			var keywords = biEmail.Properties["Activity_Keywords"].ValueAsString;
			if (string.IsNullOrEmpty(keywords))
			{
				keywords = value;
			}
			else
			{
				keywords = keywords + "; " + value;
			}
			biEmail.Properties["Activity_Keywords"].Value = keywords;
		}
	}
}
