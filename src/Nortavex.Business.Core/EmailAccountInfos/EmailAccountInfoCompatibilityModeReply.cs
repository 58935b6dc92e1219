using System.Collections.Generic;
using OblaTec.BW2Browser;
using Nortavex.Controls;

namespace Nortavex.Business.EmailAccountInfos
{
    /// <summary>
    /// Variant for replies and forwards of an account without layout: the account's reply template
    /// followed by the original message, whose pictures join the caller's.
    /// </summary>
    public class EmailAccountInfoCompatibilityModeReply : EmailAccountInfoCompatibilityMode
    {
        public EmailAccountInfoCompatibilityModeReply(Portal portal, long emailAccountId, string email) : base(portal, emailAccountId, email)
        {
            this.Purpose = EmailPurpose.ForwardAndReply;
        }

        protected override string GetTemplateText(Dictionary<string, byte[]> pictures)
        {
            if (OriginalContent == null || string.IsNullOrEmpty(OriginalContent.Body))
            {
                return Template;
            }

            if (OriginalContent.Pictures != null)
            {
                // When keys collide, the picture already present wins.
                foreach (var kvp in OriginalContent.Pictures)
                {
                    if (!pictures.ContainsKey(kvp.Key))
                    {
                        pictures.Add(kvp.Key, kvp.Value);
                    }
                }
            }

            if (Format == EmailFormat.Html)
            {
                return FormattedTextConverter.MergeHtmlContent(new[] { Template, OriginalContent.Body }, pictures);
            }

            return Template + "\r\n\r\n" + OriginalContent.Body;
        }
    }
}
