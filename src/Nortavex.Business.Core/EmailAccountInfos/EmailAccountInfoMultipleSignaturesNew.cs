/*
 * Multiple-signature account info for new emails. The purpose is fixed to new email in the
 * constructor, and the template text is the account's layout with its placeholders turned into
 * anchor areas; the pictures argument is not used.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using Nortavex.Controls;
using System.Web;

namespace Nortavex.Business.EmailAccountInfos
{
    public class EmailAccountInfoMultipleSignaturesNew : EmailAccountInfoMultipleSignatures
    {
        public EmailAccountInfoMultipleSignaturesNew(Portal portal, long emailAccountId, string email) : base(portal, emailAccountId, email)
        {
            this.Purpose = EmailPurpose.NewEmail;
        }

        protected override string GetTemplateText(Dictionary<string, byte[]> pictures)
        {
            return ReplacePlaceholdersWithAnchors(this.Layout);
        }
    }
}
