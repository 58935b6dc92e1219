/*
 * Drives an email recipient tag input. Typed text is searched asynchronously, and results are kept
 * only when their owner type is supported. The suggestion list then gets the typed address itself,
 * browse entries per supported group, and mailing list entries. Picking a browse entry cancels
 * that tag, opens a multi-select browse, queries the chosen items' addresses through an SQL
 * template, and adds them in one suspended batch. An owner implementing
 * IEmailTagInputControllerBusinessItem is asked before each add and told after adds and collection
 * changes. The constructor fills the browse GUIDs and supported owner BOIDs once; search and
 * browse then read them.
 */
using System.Linq;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Activities;
using Nortavex.ObjectModel;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;
using System.Collections.Generic;
using System;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Business.CRM.Activity
{
	public class EmailTagInputController : TagInputController<EmailTagInputData>
	{
		/// <summary>
		/// Custom-data key that holds a tag's address. It is also the column name read from the
		/// query results in AddEmailTags.
		/// </summary>
		protected const string TagCustomDataEmail = "Email";

		private readonly string[] supportedBrowseGuids;
		/// <summary>
		/// BOIDs whose addresses may appear in search results; filled once in the constructor.
		/// </summary>
		private readonly HashSet<long> supportedEmailOwnerBoids;

		private readonly bool browseEmailDistributionList;

		/// <summary>
		/// Maps each browsable type to its group or object GUID. EmailDistributionList and AnyEmail
		/// have no entry: distribution lists are handled by browseEmailDistributionList, and the
		/// typed-address suggestion is offered whatever the flags.
		/// </summary>
		private static readonly Dictionary<EmailTagInputSupportedItemTypes, string> supportedItemTypeBrowseGuids = new Dictionary<EmailTagInputSupportedItemTypes, string>
		{
			{ EmailTagInputSupportedItemTypes.Employee, Constants.Organization.Groups.Employees.Guid },
			{ EmailTagInputSupportedItemTypes.Contact, Constants.Accounts.Groups.Contacts.Guid },
			{ EmailTagInputSupportedItemTypes.Account, Constants.Accounts.Groups.Accounts.Guid },
			{ EmailTagInputSupportedItemTypes.PrivateContact, Constants.Accounts.Objects.PrivateContact.Guid },
			{ EmailTagInputSupportedItemTypes.Team, Constants.Organization.Groups.Teams.Guid },
		};


		public EmailTagInputController(ActivityBase activity, string controlName, EmailTagInputSupportedItemTypes supportedTypes)
			: base(activity, controlName)
		{
			// Keeps every entry whose flag is set. For example, Employee | Team keeps the
			// Employees and Teams GUIDs in dictionary order.
			supportedBrowseGuids = supportedItemTypeBrowseGuids
				.Where(x => (x.Key & supportedTypes) != 0)
				.Select(x => x.Value)
				.ToArray();

			// A GUID naming a business object group contributes all of its member ids; any other
			// GUID is resolved as a single object id.
			supportedEmailOwnerBoids = supportedBrowseGuids
				.SelectMany(guid => portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(guid)
					? portal.ConfigurationInfo.BusinessObjectGroupInfos[guid].GetMemberIds()
					: new[] { portal.GetItemIDbyGUID(guid) })
				.ToHashSet();
				

			browseEmailDistributionList = (supportedTypes & EmailTagInputSupportedItemTypes.EmailDistributionList) != 0;

		}
		
		/// <summary>
		/// Runs the base handling first, then reacts only to collection changes on its own control.
		/// It passes the semicolon-joined addresses to the owner and returns focus to the control.
		/// </summary>
		public void OnControlEvent(Control sender, ControlEventArg e)
		{
			base.OnControlEvent(sender, e);

			if (!ReferenceEquals(sender, tagInputControl))
			{
				return;
			}

			switch (e)
			{
				case TagInputControl.TagCollectionModified _:
					(owner as IEmailTagInputControllerBusinessItem)?.OnTagCollectionModified(tagInputControl.Name, GetEmailsAsString());
					tagInputControl.SetFocus();
					break;
			}
		}

		public string GetEmailsAsString()
		{
			return string.Join(";", tagInputControl.Tags.Select(x => GetTagEmail(x)).Where(x => !string.IsNullOrWhiteSpace(x)));
		}

		/// <summary>
		/// Browse entries carry a browse GUID and are cancelled so that they never become
		/// recipients. Mailing-list GUIDs expand the chosen lists, and every other GUID opens a
		/// browse. A tag with a nonzero BOID is reported to the owner; a free-typed address has
		/// BOID 0 and is not.
		/// </summary>
		protected override void OnTagAdding(TagInputControl.TagAdding tagAdding)
		{
			//Check if Tag is a browse tag and cancel and browse if it is
			string browseGuid = tagAdding.Tag.get_CustomString(TagCustomDataBrowseGuid);
			if (!string.IsNullOrEmpty(browseGuid))
			{
				tagAdding.Cancel = true;

				if (browseGuid.Equals(Constants.Activities.Objects.PersonalMailingList.Guid)
					|| browseGuid.Equals(Constants.Activities.Objects.GlobalMailingList.Guid))
				{
					GetEmailsFromMailDistributionLists(browseGuid);
				}
				else
				{
					BrowseForEmails(browseGuid);
				}
			}
			else if (tagAdding.Tag.ItemBOID != 0L)
			{
				SetRelationByEmailItem(tagAdding.Tag);
			}
		}

		/// <summary>
		/// Returns a WHERE fragment so that the browse offers only items with an address. Employees
		/// and teams need an active email account; contacts, accounts and private contacts need at
		/// least one non-empty email column. Other groups get an empty string.
		/// </summary>
		private string GetSqlRestrictionByActiveEmailAddress(string browseGuid)
		{
			long groupId = portal.GetItemIDbyGUID(browseGuid);

			if (groupId == Constants.Organization.Groups.Employees.Id)
			{
				return $"EXISTS (SELECT EmailAccount_Email FROM terpEmailAccounts WHERE EmailAccount_ID = Personnel_Default_EmailAccount_ID AND EmailAccount_Active = 1)";
			}
			else if (groupId == Constants.Accounts.Groups.Contacts.Id)
			{
				return "(AccountContact_Email1 <> '' OR AccountContact_Email2 <> '' OR AccountContact_Email3 <> '' OR AccountContact_Email4 <> '' OR AccountContact_Email5 <> '' OR AccountContact_Email6 <> '')";
			}
			else if (groupId == Constants.Accounts.Groups.Accounts.Id)
			{
				return "(Account_Email1 <> '' OR Account_Email2 <> '' OR Account_Email3 <> '' OR Account_Email4 <> '')";
			}
			else if (groupId == Constants.Accounts.Objects.PrivateContact.Id)
			{
				return "(PersonnelContact_Email1 <> '' OR PersonnelContact_Email2 <> '' OR PersonnelContact_Email3 <> '' OR PersonnelContact_Email4 <> '' OR PersonnelContact_Company_Email1 <> '' OR PersonnelContact_Company_Email2 <> '')";
			}
			else if (groupId == Constants.Organization.Groups.Teams.Id)
			{
				return $"EXISTS (SELECT EmailAccount_Email FROM terpEmailAccounts WHERE EmailAccount_Item_ID = Team_ID AND EmailAccount_Active = 1)";
			}

			return string.Empty;
		}

		private void SetRelationByEmailItem(TagInput tag)
		{
			(owner as IEmailTagInputControllerBusinessItem)?.OnTagAdded(tagInputControl.Name, tag.ItemUniqueId, GetTagEmail(tag));
		}

		/// <summary>
		/// Runs the base rules first, then lets the owner veto. When the owner does not implement
		/// the interface, the null-conditional call gives null, which is not false, so the tag is
		/// allowed.
		/// </summary>
		protected override bool CanAddTag(TagInput tag)
		{
			if (!base.CanAddTag(tag))
			{
				return false;
			}
			if ((owner as IEmailTagInputControllerBusinessItem)?.OnTagAdding(tagInputControl.Name, tag.ItemUniqueId, GetTagEmail(tag)) == false)
			{
				return false;
			}
			return true;
		}

		protected override bool TagExists(TagInput tag)
		{
			return tagInputControl.Tags.Any(x => (!tag.ItemUniqueId.IsEmpty && x.ItemUniqueId == tag.ItemUniqueId) || (tag.ItemUniqueId.IsEmpty && string.Equals(GetTagEmail(tag), GetTagEmail(x), StringComparison.InvariantCultureIgnoreCase)));
		}

		/// <summary>
		/// Cancelling or selecting nothing adds nothing. The selected ids are joined with commas
		/// into the Item_ID template parameter, and AddEmailTags processes them in selection order.
		/// </summary>
		private void BrowseForEmails(string browseGuid)
		{
			var filter = GetSqlRestrictionByActiveEmailAddress(browseGuid);
			MessageBoxButton confirmButton = MessageBoxButton.OK;
			var browsedItems = owner.BrowseMultiSelect(browseGuid, filter, string.Empty, ref confirmButton);
			if (browsedItems == null || !browsedItems.Any())
			{
				return;
			}

			var itemIds = string.Join(",", browsedItems);
			var sqlParams = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase)
				{
					{"Item_ID", itemIds}
				};
			var sql = owner.ReplaceSQL("[{SQLTemplate.Emails.SelectedItemsEmailAddresses}]", true, sqlParams);
			var result = portal.GetTableNoCacheUpdate(sql);

			AddEmailTags(result, browsedItems);
		}

		private void GetEmailsFromMailDistributionLists(string browseGuid)
		{
			// Only lists with at least one member relation can be browsed. Global lists are
			// further limited to admins or those passing the list security template.
			string extraWhere = "((SELECT Count(*) FROM terpMailDistributionListsRelations WHERE MailDistributionListRelation_MailDistributionList_ID = MailDistributionList_ID) > 0)";

			if (browseGuid == Constants.Activities.Objects.GlobalMailingList.Guid)
			{
				extraWhere += " AND ([{IsAdmin()}] <> 0 OR [{SQLTemplate.MailDistributionLists.WhereGlobalListSecurity}])";
			}

			MessageBoxButton confirmButton = MessageBoxButton.OK;
			var browsedItems = owner.BrowseMultiSelect(browseGuid, extraWhere, string.Empty, ref confirmButton);
			if (browsedItems == null || !browsedItems.Any())
			{
				return;
			}

			var itemIds = string.Join(",", browsedItems);
			var sqlParams = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase)
				{
					{"Item_ID", itemIds}
				};
			var sql = owner.ReplaceSQL("[{SQLTemplate.Emails.SelectMailingListEmailAddresses}]", true, sqlParams);
			var result = portal.GetTableNoCacheUpdate(sql);

			// The whole batch is rejected rather than trimmed, and duplicates are not yet removed
			// at this point. With 45 tags, 10 member rows and a limit of 50, only the message is
			// shown.
			if (tagInputControl.Tags.Count + result.RowCount > Constants.Activities.Registry.MaxNumberOfEmailRecipients.Value)
			{
				owner.ShowInformation("MaxRecipientsCountExceeded");
				return;
			}

			// Ids come from the member rows rather than from the chosen lists, so each list member
			// becomes a candidate tag.
			var colDetails = result.GetTableRows().Select(r => Convert.ToInt64(r["Item_ID"])).ToArray();
			if (!colDetails.Any())
			{
				owner.ShowInformation("MailListIsEmpty");
				return;
			}

			AddEmailTags(result, colDetails);
		}

		/// <summary>
		/// Each id is looked up in the Item_ID column. Missing-id values, ids with no row and rows
		/// with an empty address are skipped. Item_BOID completes the ItemUniqueId. Every tag
		/// passes CanAddTag before it is added and reported to the owner, one at a time.
		/// </summary>
		private void AddEmailTags(Table t, long[] ids)
		{
			try
			{
				//Suppress the modification dialog
				tagInputControl.SuspendModify();
				foreach (var memberId in ids)
				{
					if (memberId != Constants.Missing.Int64ZeroValue)
					{
						int rowIndex = t.GetRowIndex(memberId, "Item_ID");
						if (rowIndex >= 0)
						{
							var email = t.GetValueAsString(rowIndex, TagCustomDataEmail);

							if (!string.IsNullOrEmpty(email))
							{
								var boid = t.GetValueAsInt64(rowIndex, "Item_BOID");

								var tagInput = CreateTagInput(new EmailTagInputData
								{
									ItemUniqueId = new ItemUniqueId(memberId, boid),
									Email = email
								});
								if (CanAddTag(tagInput))
								{
									tagInputControl.AddTag(tagInput);
									SetRelationByEmailItem(tagInput);
								}
							}
						}
					}
				}

			}
			finally
			{
				//Show the modification dialog again
				tagInputControl.ResumeModify();
			}
		}

		protected override TagInput CreateTagInput(EmailTagInputData inputData)
		{
			var tagInput = base.CreateTagInput(inputData);
			// Adds the email address to the tag to text
			if(!inputData.ItemUniqueId.IsEmpty)
			{
				tagInput.Text += " (" + inputData.Email + ")";
			}
			else
			{
				tagInput.Text = inputData.Email;
				tagInput.IconKey = "email_draft";
			}

			if (!string.IsNullOrEmpty(inputData.Email))
			{
				SetTagEmail(tagInput, inputData.Email);
				if (ContainerFactory.GetItem<IEmailCertificateService>().ActiveCertificateExists(inputData.Email))
				{
					tagInput.SecondIconKey = "security_keys";
				}
			}
			return tagInput;
		}

		/// <summary>
		/// An address not linked to a business item is always accepted; linked ones need a
		/// supported owner BOID.
		/// </summary>
		private bool IsEmailOwnerSupported(long boid)
		{
			//email address not connected to a business item
			if (boid == 0L)
			{
				return true;
			}
			return supportedEmailOwnerBoids.Contains(boid);
		}

		/// <summary>
		/// The query runs asynchronously on the control; its table comes back through EndSearch.
		/// </summary>
		protected override void BeginSearch(TagInputControl.TextChanged textChanged)
		{
			var emailSearchSql = new EmailAddressesIntelliSense().GetSelectionSql(textChanged.Text, portal);

			tagInputControl.AsyncGetTable(textChanged, emailSearchSql);
		}

		/// <summary>
		/// Drops any result whose owner BOID is unsupported, for example a contact's address when
		/// contacts were not enabled.
		/// </summary>
		protected override IReadOnlyList<EmailTagInputData> EndSearch(TagInputControl.AsyncDataAvailable asyncDataAvailable)
		{
			var emailDataAvailable = new EmailAddressesIntelliSense();
			emailDataAvailable.ParseSelectionResults(asyncDataAvailable.Table, portal);

			var resultsData = new List<EmailTagInputData>();
			foreach (var value in emailDataAvailable)
			{
				if (IsEmailOwnerSupported(value.OwnerBoid))
				{
					resultsData.Add(new EmailTagInputData { ItemUniqueId = new ItemUniqueId(value.OwnerId, value.OwnerBoid), Email = value.Email });
				}
			}

			return resultsData;
		}

		/// <summary>
		/// After the base results, the typed text is offered as a tag if it is a valid address. A
		/// separator is added only when something precedes it, followed by one browse entry per
		/// supported GUID and, if enabled, the two mailing-list entries after another separator.
		/// </summary>
		protected override void AddToSearchResults(TagInputControl.TextChanged tagInputControlTextChanged)
		{
			base.AddToSearchResults(tagInputControlTextChanged);

			var tags = tagInputControlTextChanged.Tags;

			//Add current text as a tag
			if (!string.IsNullOrWhiteSpace(tagInputControlTextChanged.Text) && TextConverter.ValidateEmailAddresses(tagInputControlTextChanged.Text))
			{
				tags.Add(CreateTagInput(new EmailTagInputData { ItemUniqueId = ItemUniqueId.Empty, Email = tagInputControlTextChanged.Text }));
			}

			//Add a separator
			if (tags.Count > 0)
			{
				tags.Add(TagInput.Separator);
			}

			//Add browse tags
			foreach (var guid in supportedBrowseGuids)
			{
				tags.Add(CreateBrowseTagInput(guid));
			}

			if (browseEmailDistributionList)
			{
				tags.Add(TagInput.Separator);
				tags.Add(CreateBrowseTagInput(Constants.Activities.Objects.PersonalMailingList.Guid));
				tags.Add(CreateBrowseTagInput(Constants.Activities.Objects.GlobalMailingList.Guid));
			}
		}

		private static string GetTagEmail(TagInput tagInput)
		{
			return tagInput.get_CustomString(TagCustomDataEmail);
		}

		private static void SetTagEmail(TagInput tagInput, string email)
		{
			tagInput.set_CustomString(TagCustomDataEmail, email);
		}
	}
}
