/*
 * External input action that ends a campaign target's subscription. Initialize with an item or
 * placeholders builds the state and checks, on a read-only copy of the target, that its campaign
 * is a newsletter campaign. Initialize with a URL token only restores the state. ExecuteAction
 * then opens the target for editing, ends the subscription and saves it.
 */
using System;
using System.Collections;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;
using static Nortavex.Business.Constants.Projects;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Projects.Campaigns.ExternalActions
{
	public class CancelCampaignTargetSubscription : IExternalInputActionCommand
	{
		#region Fields
		readonly Portal portal;
		CampaignTargetExternalActionState state;
		#endregion

		#region Constructors
		public CancelCampaignTargetSubscription(Portal portal)
		{
			this.portal = portal;
		}
		#endregion

		#region IExternalInputActionCommand
		public void ExecuteAction(long actionId)
		{
			var target = portal.OpenTypedItem<Campaigns.CampaignTarget>(state.TargetId, Constants.Projects.Objects.CampaignTarget.Id, BusinessItem.OpenStyle.Normal);

			try
			{
				target.EndSubscription();
				target.SaveAndClose();
			}
			finally
			{
				// Closing in finally releases the target even when EndSubscription or the save
				// throws.
				BusinessItem.CloseItemIfOpen(target);
			}
		}

		public string GetRedirectUrl(string redirectUrl)
		{
			return redirectUrl;
		}

		public string GetUrlState()
		{
			return state.AsUrlParameter;
		}

		public void Initialize(BusinessItem biItem, IDictionary replacements = null)
		{
			// The state is stored only after the newsletter check passes, so a failed check leaves
			// this command without state.
			var state = biItem != null ? new CampaignTargetExternalActionState(biItem) : new CampaignTargetExternalActionState(replacements);
			var target = biItem != null
				? biItem.OpenTypedItem<Campaigns.CampaignTarget>(state.TargetId, Constants.Projects.Objects.CampaignTarget.Id, BusinessItem.OpenStyle.OpenReadOnly)
				: portal.OpenTypedItem<Campaigns.CampaignTarget>(state.TargetId, Constants.Projects.Objects.CampaignTarget.Id, BusinessItem.OpenStyle.OpenReadOnly);

			try
			{
				if (!target.IsNewsLetterCampaign)
				{
					throw new InvalidOperationException("Subscription actions are available only for campaings with IsNewsletter flag");
				}
			}
			finally
			{
				// The read-only target is closed whether or not the newsletter check throws.
				BusinessItem.CloseItemIfOpen(target);
			}

			this.state = state;
		}

		public void Initialize(string urlState)
		{
			this.state = new CampaignTargetExternalActionState(urlState);
		}
		#endregion
	}
}
