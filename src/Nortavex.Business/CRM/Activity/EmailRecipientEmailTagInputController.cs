/*
 * Email tag input for employees, teams, accounts, contacts, private contacts, distribution lists
 * and free-typed addresses. It converts between its tags and EmailRecipient values.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.Controls;
using OblaTec.BusinessSuite.Activities;

namespace Nortavex.Business.CRM.Activity
{
	public class EmailRecipientEmailTagInputController : EmailTagInputController
	{
		public EmailRecipientEmailTagInputController(ActivityBase activity, string controlName)
			: base(activity, controlName,
			//Explicitly support Employees, Teams, Accounts, Contacts, Private Contacts, Text Emails
			EmailTagInputSupportedItemTypes.Employee | EmailTagInputSupportedItemTypes.Team | EmailTagInputSupportedItemTypes.Account | EmailTagInputSupportedItemTypes.Contact | EmailTagInputSupportedItemTypes.PrivateContact | EmailTagInputSupportedItemTypes.AnyEmail| EmailTagInputSupportedItemTypes.EmailDistributionList)
		{ }

		public IReadOnlyList<EmailRecipient> GetEmailRecipients()
		{
			// Each recipient pairs the tag's item id with the address stored in the tag's custom
			// data, which may be empty for tags created without an address.
			return tagInputControl.Tags.Select(tagInput => new EmailRecipient(tagInput.ItemUniqueId, tagInput.get_CustomString(TagCustomDataEmail))).ToList();
		}

		/// <summary>
		/// Replaces every tag while modification is suspended, then clears Modified so that loading
		/// recipients does not count as a user edit. Tags are added directly, without CanAddTag or
		/// the owner callbacks. ResumeModify runs even if building a tag throws.
		/// </summary>
		public void SetEmailRecipients(IEnumerable<EmailRecipient> recipients)
		{
			try
			{
				//suppress the dialog
				tagInputControl.SuspendModify();

				tagInputControl.Tags.Clear();

				foreach (var recipient in recipients)
				{
					var tagInput = CreateTagInput(
						new EmailTagInputData{ItemUniqueId = recipient.RelatedItemUniqueId, Email = recipient.Email});
					tagInputControl.AddTag(tagInput);
				}
				tagInputControl.Modified = false;
			}
			finally
			{
				tagInputControl.ResumeModify();
			}
		}
	}
}
