/*
 * Holds the campaign id and target id that an external input action works on, and converts them to
 * and from a URL token. It can be built from an email activity's properties, from a placeholder
 * dictionary, or from a token made by AsUrlParameter. Every constructor ends with AssertIds, so an
 * instance always carries two non-zero ids.
 */
using System;
using System.Collections;
using System.Text;
using System.Web;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Projects;

namespace Nortavex.Business.CRM.Projects.Campaigns.ExternalActions
{
	public class CampaignTargetExternalActionState
	{
		#region Constructors
		public CampaignTargetExternalActionState(BusinessItem email)
		{
			CampaignId = email.Properties["Activity_Project_ID"].ValueAsInt64;
			TargetId = email.Properties["Activity_Item_ID"].ValueAsInt64;

			AssertIds();
		}

		public CampaignTargetExternalActionState(IDictionary replacements)
		{
			if (replacements == null)
				throw new InvalidOperationException("Placeholders for the external input action were not found. Please check if the email is being used correctly");

			long campaignId;
			// Values are converted with Convert.ToString before parsing, so numeric or string
			// entries both work. A missing or unparsable entry leaves the id at zero, which
			// AssertIds then rejects.
			if (replacements.Contains("CampaignId") && long.TryParse(Convert.ToString(replacements["CampaignId"]), out campaignId))
			{
				CampaignId = campaignId;
			}

			long targetId;
			if (replacements.Contains("TargetId") && long.TryParse(Convert.ToString(replacements["TargetId"]), out targetId))
			{
				TargetId = targetId;
			}

			AssertIds();
		}

		public CampaignTargetExternalActionState(string urlState)
		{
			// Reverses AsUrlParameter: the token decodes to ASCII text of the form
			// campaignId;targetId. For example, 12;345 gives CampaignId 12 and TargetId 345.
			urlState = Encoding.ASCII.GetString(HttpServerUtility.UrlTokenDecode(urlState));
			var states = urlState.Split(';');

			// Exactly two parts are required, so a missing separator or an extra segment is
			// rejected.
			if (states.Length != 2)
				throw new ArgumentException($"External input action command CancelCampaignTargetSubscription cannot be initilize with url state {urlState}");

			long campaignId;

			if (!long.TryParse(states[0], out campaignId))
			{
				throw new ArgumentException($"External input action command CancelCampaignTargetSubscription cannot be initilize with token {states[0]} for campaign id. Url state {urlState}");
			}

			long targetId;

			if (!long.TryParse(states[1], out targetId))
			{
				throw new ArgumentException($"External input action command CancelCampaignTargetSubscription cannot be initilize with token {states[1]} for target id. Url state {urlState}");
			}

			CampaignId = campaignId;
			TargetId = targetId;

			AssertIds();
		}
		#endregion

		#region Public methods
		public long CampaignId { get; private set; }
		public long TargetId { get; }

		public string AsUrlParameter
		{
			get
			{
				// The ids are joined as ASCII text and then URL-token encoded. For example, 12 and
				// 345 encode the text 12;345.
				return HttpServerUtility.UrlTokenEncode(Encoding.ASCII.GetBytes($"{CampaignId};{TargetId}"));
			}
		}
		#endregion

		#region Private methods
		void AssertIds()
		{
			// Zero in either id counts as missing and throws.
			if (CampaignId == 0 || TargetId == 0)
			{
				throw new ArgumentException($"External input action command CancelCampaignTargetSubscription need valid campaign and target id");
			}
		}
		#endregion
	}
}
