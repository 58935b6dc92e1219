using System;
using System.Collections.Generic;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.EmailRules;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Utils;
using Xunit;

namespace Nortavex.Business.Tests
{
	public class EmailTests
	{
		private static string Actions(Guid action, string value) =>
			new List<EmailRuleActionValue> { new EmailRuleActionValue { ActionId = action, Value = value } }.Serialize();

		[Fact]
		public void EmailRuleWhoseConditionMatchesTheMessageSetsItsPriorityAndAnotherRuleDoesNot()
		{
			var portal = Program.Join();
			var email = Program.Opened<Email>(Constants.Activities.Objects.Email.Guid, 40, 500,
				"Activity_Subject", "Invoice 1001", "Activity_From", "anna@example.org", "Runtime_Cc", "", "Activity_Remarks", "<p>Hello</p>",
				"Activity_Priority_Dimension_ID", null, "Activity_Flag_Dimension_ID", null, "Activity_Account_ID", null);
			LoggedInPortal.Rows("terpEmailRules", "EmailRule_Condition, EmailRule_Actions",
				"Contains([Subject], 'Invoice')", Actions(EmailRuleConstants.Action.AssignPriority.Id, "7"),
				"[Sender] = 'bob@example.org'", Actions(EmailRuleConstants.Action.AssignFlag.Id, "8"));
			LoggedInPortal.Rows("tbw2Items", "Item_ID", 7L);

			var service = ContainerFactory.GetItem<Func<IEmailRuleService>>()();
			service.Init(email, 3);
			service.CheckEmailRules(portal.CreateDBScript());

			Assert.Equal(7L, Convert.ToInt64(email.Properties["Activity_Priority_Dimension_ID"].Value));
			Assert.Null(email.Properties["Activity_Flag_Dimension_ID"].Value);
			Assert.Contains(LoggedInPortal.Statements, s => s.Contains("[EmailRule_EmailAccount_ID] = @emailAccountId") && s.Contains("= 3"));
		}
	}
}
