/*
 * External input action that sends the visitor to a subscription management page for the item
 * related to a campaign target. Unlike the other actions, it keeps the related item's id and
 * business object id rather than campaign and target ids, and encodes them as an ASCII URL token.
 * ExecuteAction makes no change. GetRedirectUrl replaces the given URL with one built by the
 * subscriber token service.
 */
using System;
using System.Collections;
using System.Text;
using System.Web;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;
using static Nortavex.Business.Constants.Projects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.Campaigns.ExternalActions
{
	public class ManageCampaignSubscriptions : IExternalInputActionCommand
	{
		#region Fields
		readonly Portal portal;
		long targetItemId;
		long targetItemBoid;
		#endregion

		#region Constructors
		public ManageCampaignSubscriptions(Portal portal)
		{
			this.portal = portal;
		}
		#endregion

		#region IExternalInputActionCommand
		public void ExecuteAction(long actionId)
		{
		}

		public string GetRedirectUrl(string redirectUrl)
		{
			// The incoming redirectUrl is not used; the URL comes only from the stored related
			// item ids.
			return new CampaignSubscriberTokenService(portal).CreateUrl(new ItemUniqueId(targetItemId, targetItemBoid));
		}

		public string GetUrlState()
		{
			// The token text is targetItemId;targetItemBoid, for example 57;9 for item 57 of
			// business object 9, which Initialize(string) reverses.
			return HttpServerUtility.UrlTokenEncode(Encoding.ASCII.GetBytes($"{targetItemId};{targetItemBoid}"));
		}

		public void Initialize(BusinessItem biItem, IDictionary replacements = null)
		{
			// biItem is read as the email activity, and its Activity_Item_ID gives the campaign
			// target id.
			long targetItemId = biItem.Properties["Activity_Item_ID"].ValueAsInt64;

			var target = biItem.OpenTypedItem<Campaigns.CampaignTarget>(targetItemId, Constants.Projects.Objects.CampaignTarget.Id, BusinessItem.OpenStyle.OpenReadOnly);

			try
			{
				if (!target.IsNewsLetterCampaign)
				{
					throw new InvalidOperationException("Subscription actions are available only for campaings with IsNewsletter flag");
				}

				// The ids stored are those of the item related to the target, not the target's own
				// ids.
				var uniqueId = target.GetRelatedItemUniqueId(portal);
				this.targetItemId = uniqueId.Id;
				this.targetItemBoid = uniqueId.Boid;
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(target);
			}
		}

		public void Initialize(string urlState)
		{
			urlState = Encoding.ASCII.GetString(HttpServerUtility.UrlTokenDecode(urlState));
			var states = urlState.Split(';');

			// Exactly two parts are required, and both must parse as numbers below; otherwise the
			// decoded text is reported in the exception.
			if (states.Length != 2)
				throw new ArgumentException($"External input action command ManageCampaignSubscriptions cannot be initilize with url state {urlState}");

			long targetItemId;
			if (!long.TryParse(states[0], out targetItemId))
			{
				throw new ArgumentException($"External input action command ManageCampaignSubscriptions cannot be initilize with token {states[0]} for target item id. Url state {urlState}");
			}

			long targetItemBoid;
			if (!long.TryParse(states[1], out targetItemBoid))
			{
				throw new ArgumentException($"External input action command ManageCampaignSubscriptions cannot be initilize with token {states[1]} for target item boid. Url state {urlState}");
			}

			this.targetItemId = targetItemId;
			this.targetItemBoid = targetItemBoid;
		}
		#endregion
	}
}
