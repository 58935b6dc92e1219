/*
 * Fills a single fixed email template for an account that has no selectable signatures. The
 * template is loaded once through the provider's template loader and then cached. ReplaceSignature
 * rebuilds the text from GetTemplateText and then fills in the signature placeholders.
 * ReplaceSalutation substitutes the salutation placeholder in whatever text the caller passes.
 * Picking a signature by id is not supported: those members throw NotImplementedException, and the
 * others report a single signature and language 0.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using OblaTec.BW2Browser;
using Nortavex.Controls;
using System.Web;

namespace Nortavex.Business.EmailAccountInfos
{
    public abstract class EmailAccountInfoCompatibilityMode : EmailAccountInfo
    {
        private string m_Template = null;

        public EmailAccountInfoCompatibilityMode(Portal portal, long emailAccountId, string email) : base(portal, emailAccountId, email)
        {
        }

        protected string Template
        {
            get
            {
                // Loaded on first read and cached afterwards. A null result from the loader is not
                // cached, so the loader is called again on the next read.
                if (m_Template != null)
                {
                    return m_Template;
                }

                m_Template = EmailAccountInfoProvider.EmailTemplateInfoLoader.GetEmailTemplate(portal, EmailAccountId, Format, Purpose);
                return m_Template;
            }
        }

        /// <summary>
        /// Returns true whenever the caller's remarks differ in any way from the cached template,
        /// including case or whitespace. Only an untouched template counts as not needing
        /// replacement.
        /// </summary>
        public override bool ReplaceSignatureNeedTemplateReplacement(string remarks)
        {
            if (Template != remarks)
            {
                return true;
            }

            return false;
        }

        public override bool ContainsSignature(long signatureId)
        {
            throw new NotImplementedException("Compatibility mode does not support signature selection");
        }

        public override string ReplaceSignatureById(long signatureId, string LayoutTemplate, Dictionary<string, byte[]> originalPictures)
        {
            throw new NotImplementedException("Compatibility mode does not support signature replacement");
        }

        /// <summary>
        /// The incoming LayoutTemplate and languageId are ignored. The result is always rebuilt
        /// from GetTemplateText, so any edits in the caller's text are not carried over.
        /// </summary>
        public override string ReplaceSignature(string LayoutTemplate, Dictionary<string, byte[]> pictures, long languageId = 0)
        {
            string remarks = GetTemplateText(pictures);
            remarks = ReplaceSignaturePlaceholders(remarks);
            return remarks;
        }

        /// <summary>
        /// Replace salutation
        /// </summary>
        /// <returns>Remarks with updated salutation</returns>
        public override string ReplaceSalutation(string LayoutTemplate, string salutation, Dictionary<string, byte[]> originalPictures)
        {
            // A null or empty template is returned unchanged.
            if (!string.IsNullOrEmpty(LayoutTemplate))
            {
                // Email template manage easy text replace since the parameter is NOT HTML encoded (like the HTML)
                string searchText = Constants.Activities.Registry.SalutationPlaceholder.Value;
                // The raw placeholder is tried first, and the HTML-encoded form only when the raw
                // one is absent, so at most one of the two forms is replaced.
                if (LayoutTemplate.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    // The placeholder text is used as a case-insensitive regular expression
                    // pattern, and every match is replaced by the salutation.
                    return Regex.Replace(LayoutTemplate, searchText, salutation, RegexOptions.IgnoreCase);
                }

                // If using HTML, the placeholder is by default HTML encoded
                searchText = HttpUtility.HtmlEncode(searchText);
                if (LayoutTemplate.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    return Regex.Replace(LayoutTemplate, searchText, salutation, RegexOptions.IgnoreCase);
                }
            }

            return LayoutTemplate;
        }

        internal override void SetReplaceSignatureRequiresTemplateReplacement(EmailAccountInfo other)
        {
            // The compatibility mode does not require any action
        }

        public override bool HasMultipleSignatures()
        {
            return false;
        }

        public override bool HasLanguageSpecificSignatures()
        {
            return false;
        }

        public override long GetCurrentLanguageId()
        {
            return 0;
        }

        public override void ResetCurrentSignature()
        {
            // The compatibility mode does not support signature selection so this is n/a
        }
    }
}
