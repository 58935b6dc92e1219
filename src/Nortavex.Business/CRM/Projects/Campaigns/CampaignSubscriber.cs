/*
 * Fills the salutation property's dropdown once the base layout has run.
 */
#region

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Common;

#endregion

namespace Nortavex.Business.CRM.Projects.Campaigns
{
    public class CampaignSubscriber : BusinessSuiteBase
    {
        protected override void OnLayout()
        {
            base.OnLayout();

            var p = Properties["CampaignSubscriber_Salutation"];
            SalutationHelper.FillSalutationDropDown(p);
            // Copies the value left after filling into OriginalValue, so the property starts with
            // no difference between the two.
            p.OriginalValue = p.Value;
        }
    }
}
