/*
 * Outputs the guid of the status item currently set on a campaign target.
 */
using System;
using System.Activities;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Workflows.Business.Projects
{
    public sealed class GetCampaignTargetStatus : CodeActivity
    {
        #region Properties
        [RequiredArgument]
        public InArgument<long> ProjectAccountId { get; set; }

        [RequiredArgument]
        public OutArgument<string> StatusGuid{ get; set; }
        #endregion

        #region Methods
        protected override void Execute(CodeActivityContext context)
        {
            long targetId = this.ProjectAccountId.Get(context);
            // Zero is rejected up front instead of running the query.
            if (targetId == 0)
                throw new ArgumentException("CampaignGetTargetStatus workflow activity requires a valid project account id");

            // The inner join returns no row when the target does not exist or its status id has no
            // matching item, for example when the status is NULL.
            Table result = Portal.CurrentInstance.GetTable("SELECT bi.Item_Guid AS Guid" +
                " FROM (SELECT CampaignTarget_Status_Dimension_ID FROM terpCampaignTargets WHERE CampaignTarget_ID = " + targetId + ") tpa" +
                " INNER JOIN tbw2Items bi ON tpa.CampaignTarget_Status_Dimension_ID = bi.Item_ID");

            if (result.RowCount > 0)
            {
                this.StatusGuid.Set(context, Convert.ToString(result.GetValue("Guid")));
            }
            else
            {
                // When no row is returned, this throws InvalidOperationException naming the target
                // id.
                throw new InvalidOperationException(string.Format("Failed to retrieve project account status for project account id [{0}]", targetId));
            }
        }
        #endregion
    }
}
