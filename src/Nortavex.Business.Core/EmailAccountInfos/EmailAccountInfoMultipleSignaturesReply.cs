/*
 * Multiple-signature account info for replies and forwards. The template is the layout with anchor
 * areas, the original message body is merged into the original-content area, and the base class
 * then fills the remaining layout placeholders.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using Nortavex.Controls;
using System.Web;

namespace Nortavex.Business.EmailAccountInfos
{
    public class EmailAccountInfoMultipleSignaturesReply : EmailAccountInfoMultipleSignatures
    {
        public EmailAccountInfoMultipleSignaturesReply(Portal portal, long emailAccountId, string email) : base(portal, emailAccountId, email)
        {
            this.Purpose = EmailPurpose.ForwardAndReply;
        }

        protected override string GetTemplateText(Dictionary<string, byte[]> pictures)
        {
            string remarks = ReplacePlaceholdersWithAnchors(this.Layout);
            if (this.OriginalContent != null && this.OriginalContent.Pictures != null)
            {
                foreach (var kvp in this.OriginalContent.Pictures)
                {
                    // Original-message pictures are added to the caller's dictionary in place, but
                    // a key the caller already has keeps the caller's bytes.
                    if (!pictures.ContainsKey(kvp.Key))
                    {
                        pictures.Add(kvp.Key, kvp.Value);
                    }
                }
            }
            // Without original content, the area is filled with an empty string.
            remarks = ReplaceAnchorsAreaWithContent(remarks, OriginalContent != null ? OriginalContent.Body : string.Empty, EmailLayoutPlaceholders.Instance.OriginalContent, this.Format, OriginalContent != null ? OriginalContent.Pictures : null);
            remarks = ReplaceLayoutTemplatePlaceholders(remarks);
            return remarks;
        }
    }
}
