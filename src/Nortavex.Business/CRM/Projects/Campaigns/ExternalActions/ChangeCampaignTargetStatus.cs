/*
 * External input action that sets a campaign target's status to one given by GUID and records the
 * action. The constructor takes the status GUID. Initialize restores the target state from an
 * item, placeholders or a URL token. ExecuteAction resolves the GUID, checks that it names a
 * campaign target status, and saves the target together with a statistics row in one database
 * script.
 */
using System;
using System.Collections;
using System.Data.SqlClient;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite;
using static Nortavex.Business.Constants.Projects;

namespace Nortavex.Business.CRM.Projects.Campaigns.ExternalActions
{
	public class ChangeCampaignTargetStatus : IExternalInputActionCommand
	{
		#region Fields
		CampaignTargetExternalActionState state;
		readonly Portal portal;
		string statusGuid;
		#endregion

		#region Constructors
		public ChangeCampaignTargetStatus(Portal portal, string initializeData)
		{
			if (string.IsNullOrEmpty(initializeData))
				throw new ArgumentNullException(nameof(initializeData));

			this.portal = portal;
			this.statusGuid = initializeData;
		}
		#endregion

		#region IExternalInputActionCommand
		public void ExecuteAction(long actionId)
		{
			if (string.IsNullOrEmpty(statusGuid))
			{
				throw new InvalidOperationException("Cannot execute [ChangeCampaignTargetStatus] action. The target status is not defined.");
			}

			var statusId = portal.GetItemIDbyGUID(statusGuid);

			// The GUID must resolve to an item of the campaign target status business object. Any
			// other type stops the action before the target is opened.
			if (portal.GetItemBOID(statusId) != Constants.Projects.Objects.CampaignTargetStatus.Id)
			{
				throw new InvalidOperationException("Cannot execute [ChangeCampaignTargetStatus] action. Status id has a wrong business object type.");
			}

			var target = portal.OpenTypedItem<Campaigns.CampaignTarget>(state.TargetId, Constants.Projects.Objects.CampaignTarget.Id, BusinessItem.OpenStyle.Normal);

			try
			{
				target.TargetStatusId = statusId;

				// The target save and the statistics insert are queued in one transactional script
				// and run together by db.Execute.
				using (var db = portal.CreateTransactionalDBScript())
				{
					var logQuery = $@"INSERT INTO terpCampaignExternalInputStatistics
VALUES ({target.CampaignId}, {target.ID}, GETDATE(), {actionId})";

					target.SaveAndCloseToDBScript(db);

					db.AddSQLIgnoreException(logQuery);

					db.Execute();
				}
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
			// Unlike the subscription actions, no newsletter check is made here.
			this.state = biItem != null ? new CampaignTargetExternalActionState(biItem) : new CampaignTargetExternalActionState(replacements);
		}

		public void Initialize(string urlState)
		{
			this.state = new CampaignTargetExternalActionState(urlState);
		}
		#endregion
	}
}
