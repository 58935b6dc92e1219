using System.Linq;
using System.Text;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Connectivity.Mime.Mail;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using Xunit;
using BS = Nortavex.Business.Constants;

namespace Nortavex.Connectivity.Mime.Tests
{
	/// <summary>An .eml imported behind the login as the mail import does: converted into an activity e-mail and saved.</summary>
	public class EmailImportTests
	{
		/// <summary>The import's builder for a staff member's inbox (its only hook: not private).</summary>
		private sealed class Inbox : CreateEmailBuilder
		{
			public Inbox() : base(7) { }
			protected override long GetSecurityToAssign(bool isAssignedToTeam) => 0;
		}

		[Fact]
		public void An_eml_with_cc_becomes_an_activity_email_that_is_saved()
		{
			var fields = new[] { "Activity_ID", "Activity_BOID", "Activity_Subject", "Activity_From", "Activity_To", "Activity_Remarks", "Activity_UID", "Activity_DateStart",
				"Activity_Priority_Dimension_ID", "Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Team_ID", "Activity_AssignedFrom_Personnel_ID", "Activity_Private_Dimension_ID",
				"Activity3_Encrypt", "Activity_DateEnd", "Activity_Icon_Dimension_ID", "Activity_DateReminder", "Activity_Project_ID", "Activity_Personnel_ID", "Activity_Account_ID",
				"Activity_AccountContact_ID", "Activity_PersonnelContact_ID", "Activity_ProjectTask_ID", "Activity_Activity_ID", "Activity_Item_ID", "Activity_Status_Dimension_ID",
				"Activity3_RequiresMDN", "Activity_Flag_Dimension_ID", "Activity_Keywords", "Activity_TID", "Activity_Headers", "Activity3_Signature", "Activity3_Decrypted", "Activity_PreviewRemarks" };
			var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpEmailCertificates.EmailCertificate_ID", "terpEmailCertificates.EmailCertificate_BOID",
				"terpEmailCertificates.EmailCertificate_Email" }.Concat(fields.Select(f => "terpActivities." + f)).ToArray(),
				LicenseState.Valid, typeof(BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService), typeof(Nortavex.Business.CurrencyCalculator),
				typeof(ConverterPortalStorage), typeof(Nortavex.CPortalIntegration.ICPortalConnection), typeof(Nortavex.Business.Taxes.TaxCalculator), typeof(EmailConverter));
			ClientStart.BusinessObject(95L, BS.Activities.Objects.Email.Guid, typeof(Nortavex.Business.CRM.Activity.Email).FullName, "terpActivities",
				fields.Select(f => (f, f.EndsWith("_ID") ? "bigint" : f.EndsWith("BOID") ? "int" : f.Contains("Date") ? "datetime" : f.Contains("Activity3_") || f.Contains("Requires") ? "bit" : "nvarchar", f == "Activity_Subject")).ToArray());
			ClientStart.BusinessObject(96L, BS.Activities.Objects.EmailCertificate.Guid, "", "terpEmailCertificates",
				("EmailCertificate_ID", "bigint", false), ("EmailCertificate_BOID", "int", false), ("EmailCertificate_Email", "nvarchar", false));
			// The staff member whose inbox it is.
			LoggedInPortal.Rows("SELECT Item_BOID FROM tbw2Items WHERE Item_ID=7", "Item_BOID", BS.Organization.Objects.Employee.Id);
			// No contact or e-mail account has these addresses.
			LoggedInPortal.Rows("FROM tbw2EmailAddresses INNER JOIN tbw2Items", "Item_ID, Item_BOID, EmailAddress_Address");
			var mime = "From: Anna Meier <anna@example.org>\r\nTo: bob@example.org\r\nCc: dora@example.org\r\nSubject: Offer 2026\r\nMessage-ID: <abc.123@example.org>\r\n" +
				"MIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nHello Bob,\r\nthe offer follows.\r\n";

			using (var dbs = portal.CreateDBScript())
			{
				dbs.AddBeginTransaction();
				dbs.AddCommitAllTransactionsOnExecute();
				new EmailConverter().ConvertToBusinessItemAndSave(new Inbox(), new ConverterPortalStorage(dbs), Encoding.UTF8.GetBytes(mime), 7);
				dbs.Execute();
			}

			Assert.Contains(LoggedInPortal.Statements, s => s.StartsWith("SQL INSERT INTO terpActivities ( Activity_ID, Activity_BOID, Activity_Subject, Activity_From, Activity_To,"));
			Assert.Contains(LoggedInPortal.Statements, s => s.StartsWith("SQL INSERT INTO terpEmailsRecipients") && s.Contains("VALUES (1, ") && s.Contains("'dora@example.org'"));
		}
	}
}
