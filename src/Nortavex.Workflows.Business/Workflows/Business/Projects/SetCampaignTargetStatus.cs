/*
 * Sets a campaign target's status from a status guid, saving either into a supplied DBScript or
 * directly.
 */
using System.Activities;
using System.ComponentModel;
using System.Activities.Presentation.PropertyEditing;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Workflows.Controls;
namespace Nortavex.Workflows.Business.Projects
{
    /// <summary>
    /// Property editor that browses campaign target statuses.
    /// </summary>
    public class ProjectAccountStatusEditor : PrimeGuidExpressionPropertyEditor
    {
        #region Properties
        protected override string BrowseGuid
        {
            get { return Nortavex.Business.Constants.Projects.Objects.CampaignTargetStatus.Guid; }
        }
        #endregion
    }
    public class SetCampaignTargetStatus : CodeActivity
    {
        #region Properties
        [RequiredArgument]
        [Editor(typeof(ProjectAccountStatusEditor), typeof(DialogPropertyValueEditor))]
        public InArgument<string> NewStatusGuid { get; set; }

        [RequiredArgument]
        public InArgument<long> ProjectAccountId { get; set; }

        /// <summary>
        /// When given, the save is only queued on this script and the caller must execute it. When
        /// null, SaveAndClose saves at once.
        /// </summary>
        public InArgument<object> DBScript { get; set; }
        #endregion

        #region Methods
        protected override void Execute(CodeActivityContext context)
        {
            long accountId = this.ProjectAccountId.Get(context);
            DBScript dbs = (DBScript)this.DBScript.Get(context);
            // ProjectAccountId holds the campaign target id. The item is opened before the try, so
            // a failure to open skips the finally.
            Nortavex.Business.CRM.Projects.Campaigns.CampaignTarget campaignTarget = Portal.CurrentInstance.OpenTypedItem<Nortavex.Business.CRM.Projects.Campaigns.CampaignTarget>(accountId, Nortavex.Business.Constants.Projects.Objects.CampaignTarget.Id);

            try
            {                
                long statusId = Portal.CurrentInstance.GetItemIDbyGUID(this.NewStatusGuid.Get(context));
                campaignTarget.TargetStatusId = statusId;

                if(dbs != null)
                    campaignTarget.SaveAndCloseToDBScript(dbs, false);
                else
                    campaignTarget.SaveAndClose();
            }
            finally
            {
                // Runs on both success and failure, so a target left open by a throwing guid
                // lookup or save still reaches CloseItemIfOpen.
                BusinessItem.CloseItemIfOpen(campaignTarget);
            }
        }
        #endregion
    }
}
