namespace Nortavex.Business.CRM.Projects.Campaigns.CampaignTargetMessages
{
    /// <summary>A customer's own ICampaignTargetMessageContentService that another part registers in the container; when one is
    /// registered, Startup serves ICampaignTargetMessageContentService with it in place of the built-in one.</summary>
    public interface ICustomCampaignTargetMessageContentService : ICampaignTargetMessageContentService
    {
    }
}
