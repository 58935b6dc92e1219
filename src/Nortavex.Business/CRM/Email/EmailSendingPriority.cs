namespace Nortavex.Business.CRM.Email
{
    /// <summary>
    /// Values add up: 15 means as the project account and at a set time.
    /// </summary>
    enum EmailSendingPriority
    {
        Normal = 0,
        AtTime = 5, // sending at STIME value
        AsProjectAccount = 10, // sending as account, which is in projectActivity
        AsProjectAccountAtTime = AsProjectAccount + AtTime // sending as account, which is in projectActivity, at some time
    }
}
