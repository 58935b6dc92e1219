namespace Nortavex.Business.CRM.Projects.Campaigns
{
    /// <summary>
    /// Do not change the values, think about migrating them to database too.
    /// </summary>
    public enum CampaignTargetType
    {
        /// <summary>
        /// Employee is fixed at 0 and the rest follow by position, so the order must stay as it is.
        /// </summary>
        Employee = 0,
        Account,
        AccountContact,
        CampaignSubscriber
    }
}
