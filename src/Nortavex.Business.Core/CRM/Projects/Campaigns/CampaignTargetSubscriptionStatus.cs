namespace Nortavex.Business.CRM.Projects.Campaigns
{
    /// <summary>
    /// Do not change the values, think about migrating them to database too.
    /// </summary>
    public enum CampaignTargetSubscriptionStatus
    {
        /// <summary>
        /// The subscriber is on mailing list (and he gets the campaigns).
        /// </summary>
        SubscriptionConfirmed = 0,

        /// <summary>
        /// The subscriber clicked the subscription link in email, but has not yet confirmed it.
        /// </summary>
        SubscriptionPending,

        /// <summary>
        /// The subscriber is finally unsubscribed and does not get any emails.
        /// </summary>
        CancellationConfirmed,

        /// <summary>
        /// The subscriber clicked the unsubscribe link in email, but has not yet confirmed it.
        /// </summary>
        CancellationPending,

        /// <summary>
        /// The target was taken off the campaign (the deactivation service sets it); it gets no e-mails.
        /// </summary>
        Inactive,

        /// <summary>
        /// E-mails to the subscriber came back undelivered.
        /// </summary>
        Bounced,

        /// <summary>
        /// No status recorded; the activity generation counts it as active.
        /// </summary>
        Undefined
    }
}
