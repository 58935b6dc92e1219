using System;

using OblaTec.BW2Browser;

using Nortavex.Business.EmailRules;

namespace Nortavex.Connectivity.Mime.Helpers
{
    /// <summary>
    /// Helper class to apply email rules.
    /// </summary>
    public static class EmailRulesHelper
    {
        /// <summary>
        /// Applies the e-mail rules to an specified e-mail activity addressed to the specified e-mail address id.
        /// </summary>
        /// <param name="emailGUID">The GUID of the e-mail item.</param>
        /// <param name="emailAddressId">The e-mail-address id that the e-mail was addressed to.</param>
        public static void ApplyEmailRules(string emailGUID, long emailAddressId)
        {
            using (var dbScript = Portal.CurrentInstance.CreateDBScript())
            {
                // Rule changes and the e-mail save are queued in one script and committed together
                // by Execute, so a failure before Execute writes nothing.
                dbScript.AddBeginTransaction();
                dbScript.AddCommitAllTransactionsOnExecute();
                // Cache updates are left off while the script runs.
                dbScript.AutomaticCacheUpdate = false;

                // The item is opened before the try block so the finally block can close it
                // whatever the rule service does.
                var email = Portal.CurrentInstance.OpenItem(emailGUID) as Nortavex.Business.CRM.Activity.Email;

                try
                {
                    var emailRuleService = ContainerFactory.GetItem<Func<IEmailRuleService>>().Invoke();
                    emailRuleService.Init(email, emailAddressId);

                    emailRuleService.CheckEmailRules(dbScript);
                    email.SaveAndCloseToDBScript(dbScript);

                    dbScript.Execute();
                }
                finally
                {
                    // The item is closed only if the save step did not already close it.
                    if (!email.IsClosed)
                        email.Close();
                }
            }
        }
    }
}
