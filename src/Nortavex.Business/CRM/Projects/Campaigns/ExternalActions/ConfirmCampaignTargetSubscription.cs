/*
 * External input action that confirms a pending start or end of a newsletter subscription. The
 * constructor reads which change to confirm from initializeData. Initialize restores the target
 * state from placeholders or a URL token. ExecuteAction opens the target, reads the confirmation
 * token from the related item and applies the matching confirmation before saving.
 */
using System;
using System.Collections;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;
using static Nortavex.Business.Constants.Projects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Projects.Campaigns.ExternalActions
{
	public class ConfirmCampaignTargetSubscription : IExternalInputActionCommand
	{
		#region Fields
		readonly Portal portal;
		CampaignTargetExternalActionState state;
		CampaignSubscriptionChange subscriptionChange;
		#endregion

		#region Constructors
		public ConfirmCampaignTargetSubscription(Portal portal, string initializeData)
		{
			// ToString("G") gives the enum member name, and the match ignores case, so "start" or
			// "END" are accepted. Any other value throws.
			if (string.Equals(CampaignSubscriptionChange.Start.ToString("G"), initializeData, StringComparison.InvariantCultureIgnoreCase))
			{
				this.subscriptionChange = CampaignSubscriptionChange.Start;
			}
			else if (string.Equals(CampaignSubscriptionChange.End.ToString("G"), initializeData, StringComparison.InvariantCultureIgnoreCase))
			{
				this.subscriptionChange = CampaignSubscriptionChange.End;
			}
			else
			{
				throw new ArgumentException("Cannot initialize ConfirmCampaignTargetSubscription with " + initializeData);
			}

			this.portal = portal;
		}
		#endregion

		#region IExternalInputActionCommand
		public void ExecuteAction(long actionId)
		{
			var target = portal.OpenTypedItem<Campaigns.CampaignTarget>(state.TargetId, Constants.Projects.Objects.CampaignTarget.Id, BusinessItem.OpenStyle.Normal);

			try
			{
				// confirmation token is a text of the related item
				var token = ContainerFactory.GetItem<IBusinessItemTextService>().GetText(target.GetRelatedItemUniqueId(portal).Id, ItemCacheFormat.Short);

				// subscriptionChange is always Start or End here, since the constructor throws for
				// anything else.
				if (subscriptionChange == CampaignSubscriptionChange.Start)
				{
					target.ConfirmStartSubscription(token);
				}
				else if (subscriptionChange == CampaignSubscriptionChange.End)
				{
					target.ConfirmEndSubscription(token);
				}

				// The target is saved only after the confirmation call returns.
				target.SaveAndClose();
			}
			finally
			{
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
			// Only the placeholders are used, not the item argument, so a null replacements
			// dictionary throws in the state constructor.
			this.state = new CampaignTargetExternalActionState(replacements);
		}

		public void Initialize(string urlState)
		{
			this.state = new CampaignTargetExternalActionState(urlState);
		}
		#endregion
	}
}
