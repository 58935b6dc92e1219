namespace Nortavex.Business.CRM.Projects.CampaignTargetGeneration
{
    /// <summary>A customer's own ICampaignTargetService that another part registers in the container; when one is
    /// registered, Startup serves ICampaignTargetService with it in place of the built-in one.</summary>
    public interface ICustomCampaignTargetService : ICampaignTargetService
    {
    }
}
