using System.Collections.Generic;
using OblaTec.BW2Browser;

namespace Nortavex.Business.EmailAccountInfos
{
    /// <summary>
    /// Variant for new mails of an account without layout: the body is the account's template.
    /// </summary>
    public class EmailAccountInfoCompatibilityModeNew : EmailAccountInfoCompatibilityMode
    {
        public EmailAccountInfoCompatibilityModeNew(Portal portal, long emailAccountId, string email) : base(portal, emailAccountId, email)
        {
            this.Purpose = EmailPurpose.NewEmail;
        }

        protected override string GetTemplateText(Dictionary<string, byte[]> pictures)
        {
            return Template;
        }
    }
}
