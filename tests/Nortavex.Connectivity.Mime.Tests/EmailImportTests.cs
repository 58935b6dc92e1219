/*
 * Runs the mail import end to end against the simulated login. Login registers the e-mail,
 * certificate and document tables and their column types, scripts staff member 7 as an employee,
 * and scripts that no contact has the mail's addresses. Each test then passes raw .eml bytes and
 * the Inbox builder to EmailConverter.ConvertToBusinessItemAndSave. The first test saves through a
 * real DB script and checks the recorded SQL. The second test mocks the storage to capture the
 * attachment file, scripts the rows the database returns for the saved mail, and rebuilds the mail
 * with ConvertToBytes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MailBee.Mime;
using Moq;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Connectivity.Mime.Mail;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BusinessSuite.Documents;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using Xunit;
using BS = Nortavex.Business.Constants;

namespace Nortavex.Connectivity.Mime.Tests
{
	/// <summary>An .eml imported behind the login as the mail import does: converted into an activity e-mail and saved (and written back as .eml).</summary>
	public class EmailImportTests
	{
		/// <summary>The import's builder for a staff member's inbox (its only hook: not private).</summary>
		private sealed class Inbox : CreateEmailBuilder
		{
			/// <summary>
			/// Passes 7 to the base builder. This is the same staff member the tests give the
			/// converter and whose tbw2Items row Login scripts as an employee.
			/// </summary>
			public Inbox() : base(7) { }
			/// <summary>
			/// The only override: the security to assign is 0 whether or not the mail is assigned
			/// to a team.
			/// </summary>
			protected override long GetSecurityToAssign(bool isAssignedToTeam) => 0;
		}

		/// <summary>
		/// Column names of the e-mail table. Login prefixes them with terpActivities. to form the
		/// known columns and derives each column's SQL type from its name.
		/// </summary>
		private static readonly string[] Fields = { "Activity_ID", "Activity_BOID", "Activity_Subject", "Activity_From", "Activity_To", "Activity_Remarks", "Activity_UID", "Activity_DateStart",
			"Activity_Priority_Dimension_ID", "Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Team_ID", "Activity_AssignedFrom_Personnel_ID", "Activity_Private_Dimension_ID",
			"Activity3_Encrypt", "Activity_DateEnd", "Activity_Icon_Dimension_ID", "Activity_DateReminder", "Activity_Project_ID", "Activity_Personnel_ID", "Activity_Account_ID",
			"Activity_AccountContact_ID", "Activity_PersonnelContact_ID", "Activity_ProjectTask_ID", "Activity_Activity_ID", "Activity_Item_ID", "Activity_Status_Dimension_ID",
			"Activity3_RequiresMDN", "Activity_Flag_Dimension_ID", "Activity_Keywords", "Activity_TID", "Activity_Headers", "Activity3_Signature", "Activity3_Decrypted", "Activity_PreviewRemarks",
			"Activity_Folder_Dimension_ID", "Activity3_DeliverAsPrivate", "Activity_EmbeddedPictures_Document_ID" };
		/// <summary>
		/// Document table columns, used the same way for terpDocuments.
		/// </summary>
		private static readonly string[] DocumentFields = { "Document_ID", "Document_BOID", "Document_Guid", "Document_Name", "Document_Type", "Document_Size", "Document_IsAttachment",
			"Document_IsInline", "Document_IsArchived", "Document_IsTemplate", "Document_Personnel_ID", "Document_Lock_User_ID", "Document_Creation_User_ID", "Document_Private_Dimension_ID", "Document_Hashcode" };

		/// <summary>The login with e-mails, certificates and documents (attachments); staff member 7's inbox, no contact with the mail's addresses.</summary>
		private static Portal Login()
		{
			// Starts the simulated client with these table.column names as its known columns, a
			// valid license and the listed types.
			var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpEmailCertificates.EmailCertificate_ID", "terpEmailCertificates.EmailCertificate_BOID",
				"terpEmailCertificates.EmailCertificate_Email" }.Concat(Fields.Select(f => "terpActivities." + f)).Concat(DocumentFields.Select(f => "terpDocuments." + f)).ToArray(),
				LicenseState.Valid, typeof(BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService), typeof(Nortavex.Business.CurrencyCalculator),
				typeof(ConverterPortalStorage), typeof(Nortavex.CPortalIntegration.ICPortalConnection), typeof(Nortavex.Business.Taxes.TaxCalculator), typeof(EmailConverter));
			// Registers object 95 as the e-mail on terpActivities. A column's type is picked by
			// the first rule its name matches: _ID gives bigint, BOID int, Date datetime,
			// Activity3_ or Requires bit, anything else nvarchar. So Activity_DateStart becomes
			// datetime and Activity3_RequiresMDN becomes bit. Only Activity_Subject gets true as
			// the third value.
			ClientStart.BusinessObject(95L, BS.Activities.Objects.Email.Guid, typeof(Nortavex.Business.CRM.Activity.Email).FullName, "terpActivities",
				Fields.Select(f => (f, f.EndsWith("_ID") ? "bigint" : f.EndsWith("BOID") ? "int" : f.Contains("Date") ? "datetime" : f.Contains("Activity3_") || f.Contains("Requires") ? "bit" : "nvarchar", f == "Activity_Subject")).ToArray());
			// Object 96 is the certificate table, registered with an empty class name.
			ClientStart.BusinessObject(96L, BS.Activities.Objects.EmailCertificate.Guid, "", "terpEmailCertificates",
				("EmailCertificate_ID", "bigint", false), ("EmailCertificate_BOID", "int", false), ("EmailCertificate_Email", "nvarchar", false));
			// Object 97 is the document, typed FileDocument. Size joins BOID as int, the
			// Document_Is columns are bit, and Document_Hashcode (ending in code) is varbinary.
			ClientStart.BusinessObject(97L, BS.DocumentManagement.Objects.Document.Guid, typeof(FileDocument).FullName, "terpDocuments",
				DocumentFields.Select(f => (f, f.EndsWith("_ID") ? "bigint" : f.EndsWith("BOID") || f.EndsWith("Size") ? "int" : f.StartsWith("Document_Is") ? "bit" : f.EndsWith("code") ? "varbinary" : "nvarchar", false)).ToArray());
			// The second test reads the document base folder through this manager, so attachments
			// must go through document storage.
			portal.Application.FileManager.AttachmentManager = new DocumentAttachmentManager(portal);
			// The staff member whose inbox it is.
			LoggedInPortal.Rows("SELECT Item_BOID FROM tbw2Items WHERE Item_ID=7", "Item_BOID", BS.Organization.Objects.Employee.Id);
			// No contact or e-mail account has these addresses.
			LoggedInPortal.Rows("FROM tbw2EmailAddresses INNER JOIN tbw2Items", "Item_ID, Item_BOID, EmailAddress_Address");
			return portal;
		}

		[Fact]
		public void An_eml_with_cc_becomes_an_activity_email_that_is_saved()
		{
			var portal = Login();
			// A plain-text mail with one Cc recipient, whose address the test expects to find
			// among the recipient rows.
			var mime = "From: Anna Meier <anna@example.org>\r\nTo: bob@example.org\r\nCc: dora@example.org\r\nSubject: Offer 2026\r\nMessage-ID: <abc.123@example.org>\r\n" +
				"MIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nHello Bob,\r\nthe offer follows.\r\n";

			// The script collects the converter's statements. After Execute, they show up in the
			// statements checked below.
			using (var dbs = portal.CreateDBScript())
			{
				// The transaction is begun before the converter adds anything and is committed
				// when the script executes.
				dbs.AddBeginTransaction();
				dbs.AddCommitAllTransactionsOnExecute();
				// ConverterPortalStorage wraps the script, so the converter saves into it.
				new EmailConverter().ConvertToBusinessItemAndSave(new Inbox(), new ConverterPortalStorage(dbs), Encoding.UTF8.GetBytes(mime), 7);
				dbs.Execute();
			}

			// The e-mail row's insert lists its columns in the registered order, starting with ID,
			// BOID, subject, from and to.
			Assert.Contains(LoggedInPortal.Statements, s => s.StartsWith("SQL INSERT INTO terpActivities ( Activity_ID, Activity_BOID, Activity_Subject, Activity_From, Activity_To,"));
			// The Cc address gets a recipient insert whose first value is 1.
			Assert.Contains(LoggedInPortal.Statements, s => s.StartsWith("SQL INSERT INTO terpEmailsRecipients") && s.Contains("VALUES (1, ") && s.Contains("'dora@example.org'"));
		}

		/// <summary>The .eml's text attachment is stored as a document; the e-mail opened later and written back as .eml (Save as) carries it byte for byte.</summary>
		[Fact]
		public void A_text_attachment_keeps_its_crlf_when_the_imported_email_is_written_back_as_eml()
		{
			var portal = Login();
			// The CRLF line ends are the point of the test: the round trip must return these exact
			// bytes.
			var notes = "line one\r\nline two\r\nline three!\r\n";
			// A multipart mail with a plain body part and notes.txt as a base64 attachment. The
			// encoding carries the CRLFs through the MIME text unchanged.
			var eml = "From: anna@example.org\r\nTo: bob@example.org\r\nSubject: Notes\r\nMIME-Version: 1.0\r\nContent-Type: multipart/mixed; boundary=\"b\"\r\n\r\n" +
				"--b\r\nContent-Type: text/plain\r\n\r\nThe notes.\r\n--b\r\nContent-Type: text/plain; name=notes.txt\r\nContent-Disposition: attachment; filename=notes.txt\r\n" +
				"Content-Transfer-Encoding: base64\r\n\r\n" + Convert.ToBase64String(Encoding.ASCII.GetBytes(notes)) + "\r\n--b--\r\n";

			// The attachment becomes document 11; its content is what this client's copy of the document holds.
			var storage = new Mock<IConverterPortalStorage>();
			// Path of the client's copy of document 11 under the attachment manager's base folder.
			// The mock writes the file here, and the scripted document hash is computed from it.
			var copy = ((DocumentAttachmentManager)portal.Application.FileManager.AttachmentManager).GetDocumentBasePath() + "Copy\\doc-11\\notes.txt";
			// The mock matches only calls whose last two arguments are null. It copies the
			// temporary file the converter hands over into the copy path, overwriting any file
			// already there.
			storage.Setup(x => x.CreateAttachment(It.IsAny<object>(), It.IsAny<string>(), It.IsAny<long>(), null, null)).Callback((object id, string file, long user, string guid, string ext) =>
			{
				Directory.CreateDirectory(Path.GetDirectoryName(copy));
				File.Copy(file, copy, true);
			});
			// With a mocked storage, the copied attachment file is the only thing this call leaves
			// behind.
			new EmailConverter().ConvertToBusinessItemAndSave(new Inbox(), storage.Object, Encoding.ASCII.GetBytes(eml), 7);
			// The saved e-mail 12 and its attachment, as the database gives them when the e-mail is opened.
			LoggedInPortal.Rows("SELECT Item_BOID FROM tbw2Items WHERE Item_ID=12", "Item_BOID", 95L);
			// Item 12 is the saved e-mail of object 95. Each row set is matched by a fragment of
			// the SQL that loading the e-mail is expected to send.
			LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID = 12", "Item_ID, Item_BOID, Item_Guid", 12L, 95L, "mail-12");
			LoggedInPortal.Rows("WHERE Activity_ID = 12", "Activity_ID, Activity_Subject, Activity_From, Activity_To, Activity_Remarks", 12L, "Notes", "anna@example.org", "bob@example.org", "The notes.");
			// The attachment link: document 11 of object 97, named notes with type .txt, an
			// attachment and not archived.
			LoggedInPortal.Rows("FROM terpDocuments, terpDocumentsLinks", "Document_ID, Document_BOID, Document_Name, Document_Type, Document_IsAttachment, Document_IsArchived", 11L, 97L, "notes", ".txt", true, false);
			LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID = 11", "Item_ID, Item_BOID, Item_Guid", 11L, 97L, "doc-11");
			// The hash comes from the copied file, so the stored document agrees with what the
			// converter wrote.
			LoggedInPortal.Rows("WHERE Document_ID = 11", "Document_ID, Document_Name, Document_Type, Document_IsAttachment, Document_Hashcode", 11L, "notes", ".txt", true, DocumentAttachmentManager.GetDocumentHashCode(copy));
			// The user may read it: the login's template for attachments, the document passes it, and a share.
			((Dictionary<string, string>)LoggedInPortal.Field(portal.TextElements, "m_TextElementCacheKeyValue"))["SQLTemplate.Documents.WhereHideOnlyPrivate"] = "1=1";
			// The scripted query then finds document 11, and the security row allows writing but
			// not deleting.
			LoggedInPortal.Rows("WHERE Document_ID=11 AND", "Document_ID", 11L);
			LoggedInPortal.Rows("FROM terpItemsSecuritySettings", "ItemSecuritySetting_CanWrite, ItemSecuritySetting_CanDelete", 1L, 0L);

			// Loads the bytes ConvertToBytes builds for item 12 and compares the first
			// attachment's data with the original text byte for byte.
			var back = new MailMessage();
			back.LoadMessage(new EmailConverter().ConvertToBytes(12L));
			Assert.Equal(Encoding.ASCII.GetBytes(notes), back.Attachments[0].GetData());
		}
	}
}
