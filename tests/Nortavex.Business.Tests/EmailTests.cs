/*
 * Tests the email rule service and the item email templates against the shared test portal.
 * Program.Join clears the canned answers and recorded statements, so each test queues its rows
 * after calling it. The code's results are then read from item properties or from the SQL recorded
 * in LoggedInPortal.Statements. The rule service comes from the container as a factory. The
 * template tests build HtmlTemplateService directly and reach the email service's non-public steps
 * through Call.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Nortavex.Business.Common.HtmlTemplates;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.Business.Sales.ItemEmails;
using Nortavex.ObjectModel;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.EmailRules;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Utils;
using Xunit;

namespace Nortavex.Business.Tests
{
	public class EmailTests
	{
		/// <summary>
		/// Serializes a one-entry action list, the form EmailRule_Actions holds, so a canned rule
		/// row can carry it as a plain column value.
		/// </summary>
		private static string Actions(Guid action, string value) =>
			new List<EmailRuleActionValue> { new EmailRuleActionValue { ActionId = action, Value = value } }.Serialize();

		[Fact]
		public void EmailRuleWhoseConditionMatchesTheMessageSetsItsPriorityAndAnotherRuleDoesNot()
		{
			var portal = Program.Join();
			// The email is built without its constructor and has only these properties. Priority,
			// flag and account start null, so the assertions can see which rule wrote one.
			var email = Program.Opened<Email>(Constants.Activities.Objects.Email.Guid, 500,
				"Activity_Subject", "Invoice 1001", "Activity_From", "anna@example.org", "Runtime_Cc", "", "Activity_Remarks", "<p>Hello</p>",
				"Activity_Priority_Dimension_ID", null, "Activity_Flag_Dimension_ID", null, "Activity_Account_ID", null);
			// The first rule matches the subject and assigns priority 7. The second needs a sender
			// the message does not have, so its flag 8 must stay unset.
			LoggedInPortal.Rows("terpEmailRules", "EmailRule_Condition, EmailRule_Actions",
				"Contains([Subject], 'Invoice')", Actions(EmailRuleConstants.Action.AssignPriority.Id, "7"),
				"[Sender] = 'bob@example.org'", Actions(EmailRuleConstants.Action.AssignFlag.Id, "8"));
			LoggedInPortal.Rows("tbw2Items", "Item_ID", 7L);

			var service = ContainerFactory.GetItem<Func<IEmailRuleService>>()();
			// The second argument is the email account id; the last assertion expects the rules
			// query to filter on it with the value 3.
			service.Init(email, 3);
			service.CheckEmailRules(portal.CreateDBScript());

			// Convert.ToInt64 accepts whatever numeric or string type the service stored, so the
			// check does not depend on it being a long.
			Assert.Equal(7L, Convert.ToInt64(email.Properties["Activity_Priority_Dimension_ID"].Value));
			Assert.Null(email.Properties["Activity_Flag_Dimension_ID"].Value);
			Assert.Contains(LoggedInPortal.Statements, s => s.Contains("[EmailRule_EmailAccount_ID] = @emailAccountId") && s.Contains("= 3"));
		}
	
		/// <summary>
		/// Finds an instance method by name, public or not, and invokes it. A missing name gives
		/// null and so a NullReferenceException, and overloaded names throw
		/// AmbiguousMatchException.
		/// </summary>
		private static object Call(object target, string method, params object[] args) =>
			target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(target, args);

		// The body CreateEmail builds for an invoice sent as an attachment: the template the service
		// names, from the assembly, filled with the service's replacements of the document.
		[Fact]
		public void InvoiceEmailBodyIsTheInvoiceTemplateFilledFromTheDocument()
		{
			var portal = Program.Join();
			Program.ObjectInfo(Constants.Organization.Objects.Company.Guid);
			Program.ObjectInfo(Constants.Organization.Objects.CompanySite.Guid);
			// Answers the Item_ID=1 query with the Employee object's id, so item 1 reads as an
			// employee.
			LoggedInPortal.Rows("WHERE Item_ID=1", "Item_BOID", Program.ObjectInfo(Constants.Organization.Objects.Employee.Guid).ID);
			var invoice = Program.Opened<OblaTec.BusinessSuite.Sales.Documents.Invoice>(Constants.Sales.Objects.Invoice.Guid, 700,
				"SalesDocument_Number", 1001, "SalesDocument_Date", new DateTime(2026, 3, 2), "SalesDocument_DateDue", new DateTime(2026, 4, 1),
				"SalesDocument_AmountTotal", 1949.75m, "SalesDocument_Subject", "Order <15>", "SalesDocument_Remarks", "",
				"SalesDocument_Currency_ID", 0L, "SalesDocument_Company_ID", 0L, "SalesDocument_CompanySite_ID", 0L);
			// The invoice was created without its constructor, so m_Prefix has to be set by hand.
			LoggedInPortal.SetField(invoice, "m_Prefix", "Sales");
			// The container holds several item email services. OfType with Single picks the
			// invoice one and fails unless there is exactly one.
			var service = ContainerFactory.GetItem<IEnumerable<IBusinessItemEmailService>>().OfType<SalesInvoiceEmailService>().Single();

			var replacements = (Replacements)Call(service, "GetReplacements", invoice, default(ItemUniqueId), 1, CultureInfo.InvariantCulture);
			var body = new HtmlTemplateService(portal, "CustomItemEmails", (string)Call(service, "GetEmbeddedTemplatesNamespace"))
				.GetTemplate((string)Call(service, "GetRequestTemplateName", BusinessItemEmailType.Attachment), 1, replacements);

			// The subject comes out HTML-encoded, with < becoming &lt;. The invariant culture
			// writes the dates with full month names and the amount with a thousands comma, as
			// 1,949.75.
			Assert.Contains("Order &lt;15&gt; 1001, March 02 2026, April 01 2026", body);
			Assert.Contains(" 1,949.75</p>", body);
			Assert.Contains("<a name=\"itemreporttextblock\"></a>", body);
		}
	
		// A file under CustomItemEmails beside the assembly replaces the embedded template of that name.
		[Fact]
		public void CustomTemplateBesideTheAssemblyWinsOverTheEmbeddedOne()
		{
			var portal = Program.Join();
			// The overrides folder sits beside the assembly that holds HtmlTemplateService.
			var folder = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(HtmlTemplateService).Assembly.Location), "CustomItemEmails");
			System.IO.Directory.CreateDirectory(folder);
			var file = System.IO.Path.Combine(folder, "OrderAttachment.html");
			// [{Employee}] is the placeholder syntax the replacements fill.
			System.IO.File.WriteAllText(file, "<p>[{Employee}]</p>");
			try
			{
				var replacements = new Replacements(CultureInfo.InvariantCulture);
				replacements.Add("Employee", "A & B");
				var templates = new HtmlTemplateService(portal, "CustomItemEmails", "Nortavex.Business.Sales.ItemEmails.Templates");

				// The replacement value is HTML-encoded, & becoming &amp;. A name with neither a
				// file nor an embedded template throws, as the next two lines expect.
				Assert.Equal("<p>A &amp; B</p>", templates.GetTemplate("OrderAttachment", 1, replacements));
				Assert.Throws<KeyNotFoundException>(() => templates.GetTemplate("OfferAttachment", 1, replacements));
				Assert.Throws<InvalidOperationException>(() => templates.GetTemplate("Offer", 1, replacements));
			}
			finally
			{
				// Removing the folder recursively means later tests see only the embedded
				// templates again.
				System.IO.Directory.Delete(folder, true);
			}
		}

		[Fact]
		public void EmailRuleConditionIsValidOnlyOnTheMessageFields()
		{
			Program.Join();
			var service = ContainerFactory.GetItem<Func<IEmailRuleService>>()();

			// A condition is valid only if it parses and names known fields. AccountLanguage
			// counts as one; a misspelled field or a comparison with no right side does not.
			Assert.True(service.IsConditionValid("Contains([Subject], 'Invoice') And [AccountLanguage] = 3"));
			Assert.False(service.IsConditionValid("[Subjekt] = 'Invoice'"));
			Assert.False(service.IsConditionValid("[Subject] = "));
		}
	}
}
