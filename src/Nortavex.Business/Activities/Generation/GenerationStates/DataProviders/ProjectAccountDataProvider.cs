/*
 * Adapts one campaign target record into the data provider that the generation state loaders read.
 * The constructor works out whether the subscriber is an account, an account contact or an
 * employee and fills the matching base-class IDs, then wraps the single email and mobile number in
 * lists.
 */
using System.Collections.Generic;
using System.Linq;

using OblaTec.BW2Browser;

using Nortavex.Business.CRM.Projects.Campaigns;

namespace Nortavex.Business.Activities.Generation.GenerationStates.DataProviders
{
	public class ProjectAccountDataProvider : DataProviderBase
	{
		protected List<string> smsTo;
		protected string phoneNumber;
		protected List<string> emailTo ;

		public ProjectAccountDataProvider(Portal portal, CampaignTargetData data)
			: base(portal)
		{
			id = data.TargetUniqueId.Id;
			var type = data.SubscriberUniqueId.Boid.ConvertRelatedItemToCampaignTargetType();
			// An account contact gets both IDs, with its account resolved through the portal
			// cache; any other target type sets none of the three IDs here.
			if (type == CampaignTargetType.Account)
			{
				accountId = data.SubscriberUniqueId.Id;
			}
			else if (type == CampaignTargetType.AccountContact)
			{
				accountId = portal.Cache.GetItemID(data.SubscriberUniqueId.Id, "[{AccountContact_Account_ID}]");
				accountContactId = data.SubscriberUniqueId.Id;
			}
			else if (type == CampaignTargetType.Employee)
			{
				personnelId = data.SubscriberUniqueId.Id;
			}
			projectId = data.CampaignId;
			languageId = data.LanguageId;
			// Each list holds exactly one entry, even when the record's value is null.
			emailTo = new List<string>{ data.Email };
			phoneNumber = data.PhoneNumber;
			smsTo = new List<string>{ data.MobilePhoneNumber };
		}
		
		public override IEnumerable<string> GetSmsTo()
		{
			return smsTo;
		}

		public override string GetPhoneNumber()
		{
			return phoneNumber;
		}

		public override IEnumerable<string> GetEmailTo()
		{
			return emailTo;
		}

		public override long GetProjectAccountId()
		{
			return id;
		}

		public override string ToString()
		{
			return $"{emailTo.FirstOrDefault()} {phoneNumber}";
		}
	}
}
