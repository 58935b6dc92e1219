/*
 * Builds email text from an account layout that can hold several signatures, choosing one by
 * purpose, language and order. The layout and the signature dictionary are each loaded once
 * through the provider's loaders and cached. ReplacePlaceholdersWithAnchors, called from the
 * subclasses' GetTemplateText, first turns layout placeholders into anchor-delimited areas.
 * ReplaceAnchorsAreaWithContent later fills those areas with salutation, signature or other
 * content. SelectedSignatureId and the replacement flag carry state between calls:
 * SetReplaceSignatureRequiresTemplateReplacement may set the flag, and the next ReplaceSignature
 * or ReplaceSignatureById rebuilds the template from the layout and clears it.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using OblaTec.BW2Browser;
using Nortavex.Controls;
using System.Web;

namespace Nortavex.Business.EmailAccountInfos
{
    public abstract class EmailAccountInfoMultipleSignatures : EmailAccountInfo
    {
        /// <summary>
        /// Id of the signature currently merged into the text. Zero means none has been inserted
        /// yet, so any known id will be inserted on the next call.
        /// </summary>
        protected long SelectedSignatureId = 0;
        /// <summary>
        /// When true, the next signature replacement discards the caller's text and rebuilds the
        /// template from this account's layout, then clears the flag.
        /// </summary>
        protected bool m_ReplaceSignatureNeedTemplateReplacement = false;

        private string layout = null;
        private Dictionary<long, EmailSignatureInfo> signatures = null;

        public EmailAccountInfoMultipleSignatures(Portal portal, long emailAccountId, string email) : base(portal, emailAccountId, email) 
        {
            m_ReplaceSignatureNeedTemplateReplacement = false;
            signatures = null;
            SelectedSignatureId = 0;
        }

        protected string Layout
        {
            get
            {
                if (layout != null)
                {
                    return layout;
                }

                // Cached once the loader returns a non-null layout; a null result is requested
                // again on the next read.
                layout = EmailAccountInfoProvider.EmailLayoutLoader.GetEmailLayout(portal, EmailAccountId, Format, Purpose);
                return layout;
            }
        }

        protected Dictionary<long, EmailSignatureInfo> Signatures
        {
            get
            {
                if (signatures != null)
                {
                    return signatures;
                }

                // Keyed by signature id. The purpose is mapped through GetSignaturePurposeId, so
                // any purpose other than new email or forward-and-reply loads with purpose id 0.
                signatures = EmailAccountInfoProvider.EmailSignatureInfoLoader.GetEmailSignatures(portal, EmailAccountId, GetSignaturePurposeId(Purpose), Format);
                return signatures;
            }
        }

        /// <summary>
        /// If multiple signatures are supported, we dont check the value of remarks.
        /// </summary>
        /// <param name="remarks"></param>
        /// <returns></returns>
        public override bool ReplaceSignatureNeedTemplateReplacement(string remarks)
        {
            // Returns the flag only; the remarks argument is never examined.
            return m_ReplaceSignatureNeedTemplateReplacement;
        }

        /// <summary>
        /// Since we dont allow mixed mode for signatures
        ///     a) Two layouts have different compatibility modes
        ///     b) One of the layouts has multiple signature mode
        /// </summary>
        internal bool IsTemplateReplacementRequired(EmailAccountInfo other)
        {
            // No other account means nothing to replace. Any other account that is not a
            // multiple-signature one always forces replacement. Between two multiple-signature
            // accounts, only a different layout string does; reading other.Layout may trigger that
            // account's own layout load.
            if (other == null)
            {
                return false;
            }
            else if (!(other is EmailAccountInfoMultipleSignatures))
            {
                return true;
            }

            return !string.Equals(this.Layout, ((EmailAccountInfoMultipleSignatures)other).Layout);
        }

        public override bool ContainsSignature(long signatureId)
        {
            return Signatures.ContainsKey(signatureId);
        }

        public override string ReplaceSignatureById(long signatureId, string LayoutTemplate, Dictionary<string, byte[]> pictures)
        {
            // A pending replacement or an empty template rebuilds the text from this account's
            // layout. Resetting SelectedSignatureId to 0 makes sure the signature is inserted into
            // the fresh text even if the same id was selected before.
            if (m_ReplaceSignatureNeedTemplateReplacement || string.IsNullOrEmpty(LayoutTemplate))
            {
                m_ReplaceSignatureNeedTemplateReplacement = false;
                SelectedSignatureId = 0;
                LayoutTemplate = GetTemplateText(pictures);
            }

            // An unknown id, or the id already in the text, leaves the template unchanged. For a
            // known new id, the signature placeholders in the content are filled and its inline
            // pictures are extracted into the pictures dictionary before it is merged into the
            // signature area.
            if (Signatures.ContainsKey(signatureId) && SelectedSignatureId != signatureId)
            {
                SelectedSignatureId = signatureId;
                string content = Signatures[signatureId].Content;
                content = ReplaceSignaturePlaceholders(content);
                content = FormattedTextConverter.ExtractInlinePictures(content, pictures);
                return ReplaceAnchorsAreaWithContent(LayoutTemplate, content, EmailLayoutPlaceholders.Instance.Signature, this.Format, pictures);
            }

            return LayoutTemplate;
        }

        /// <summary>
        /// The layout template and pictures will be taken from the layout
        /// </summary>
        public override string ReplaceSignature(string LayoutTemplate, Dictionary<string, byte[]> pictures, long languageId = 0)
        {
            // The same rebuild happens here, so ReplaceSignatureById, called below with a
            // non-empty template and a cleared flag, does not rebuild a second time.
            if (m_ReplaceSignatureNeedTemplateReplacement || string.IsNullOrEmpty(LayoutTemplate))
            {
                m_ReplaceSignatureNeedTemplateReplacement = false;
                SelectedSignatureId = 0;
                LayoutTemplate = GetTemplateText(pictures);
            }

            // With no signatures at all the best match is 0, and the template is returned without
            // a signature.
            var signatureId = GetBestPossibleSignature(languageId);
            if (signatureId != 0)
            {
                return ReplaceSignatureById(signatureId, LayoutTemplate, pictures);
            }

            return LayoutTemplate;
        }

        /// <summary>
        /// Replace the salutation in the template.
        /// If the format is plain text, the replacement string is searched as is
        /// If it is html format, the placeholder is expected to be encoded
        /// </summary>
        public override string ReplaceSalutation(string LayoutTemplate, string salutation, Dictionary<string, byte[]> originalPictures)
        {
            // ReplaceAnchorsAreaWithContent picks the anchors for HTML or the plain-text
            // salutation text. LayoutTemplate must not be null, because IndexOf is called on it in
            // both branches.
            return ReplaceAnchorsAreaWithContent(LayoutTemplate, salutation, EmailLayoutPlaceholders.Instance.Salutation, this.Format, originalPictures);
        }

        protected string ReplacePlaceholdersWithAnchors(string LayoutTemplate)
        {
            // In HTML, every placeholder, built-in and custom, is searched for in its HTML-encoded
            // form, since a layout placeholder written as <signature> appears as
            // &lt;signature&gt;. Each match is replaced by start anchor, HTML placeholder text and
            // end anchor, giving an area ReplaceAnchorsAreaWithContent can later fill.
            if (this.Format == EmailFormat.Html)
            {
                foreach (var placeholder in EmailLayoutPlaceholders.Instance.AllPlaceholders)
                {
                    LayoutTemplate = Regex.Replace(LayoutTemplate, HttpUtility.HtmlEncode(placeholder.LayoutPlaceholder), placeholder.StartAnchor + placeholder.HtmlPlaceholder + placeholder.EndAnchor, RegexOptions.IgnoreCase);
                }
            }
            else
            {
                // Plain text has no anchors. Only the salutation is swapped for its plain-text
                // placeholder, which is the text ReplaceAnchorsAreaWithContent later searches for;
                // the other placeholders stay in their layout form and are found by that text.
                LayoutTemplate = Regex.Replace(LayoutTemplate, EmailLayoutPlaceholders.Instance.Salutation.LayoutPlaceholder, EmailLayoutPlaceholders.Instance.Salutation.PlainTextPlaceholder, RegexOptions.IgnoreCase);
            }

            return LayoutTemplate;
        }

        public override bool HasMultipleSignatures()
        {
            // A single signature counts as not multiple.
            return Signatures.Count > 1;
        }

        /// <summary>
        /// Checks if there are special email signatures for specific languages.
        /// </summary>
        public override bool HasLanguageSpecificSignatures()
        {
            // With zero or one signature the result is always false, even if that signature has a
            // language.
            if (HasMultipleSignatures())
            {
                foreach (var signature in Signatures.Values)
                {
                    if (signature.LanguageId != 0)
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        public override long GetCurrentLanguageId()
        {
            // When nothing has been selected yet, falls back to the signature that would be chosen
            // with no specific language.
            long id = SelectedSignatureId;
            if (id == 0)
            {
                id = GetBestPossibleSignature(0);
            }

            if (id != 0)
            {
                // Matches on the signature's own SignatureId field rather than the dictionary key.
                // Returns 0 when nothing matches or there are no signatures.
                foreach (var item in Signatures)
                {
                    if (item.Value.SignatureId == id)
                    {
                        return item.Value.LanguageId;
                    }
                }
            }

            return 0;
        }

        private long GetSignaturePurposeId(EmailPurpose purpose)
        {
            // Purposes other than these two map to 0, the id of signatures without a specific
            // purpose.
            switch (purpose)
            {
                case EmailPurpose.NewEmail: return Constants.Activities.Dimensions.EmailSignaturePurposeNewEmail.Id;
                case EmailPurpose.ForwardAndReply: return Constants.Activities.Dimensions.EmailSignaturePurposeForwardAndReply.Id;
                default: return 0;
            }
        }

        internal override void SetReplaceSignatureRequiresTemplateReplacement(EmailAccountInfo other)
        {
            // This only ever sets the flag, so a false result leaves an earlier pending
            // replacement in place.
            if (IsTemplateReplacementRequired(other))
            {
                m_ReplaceSignatureNeedTemplateReplacement = true;
            }
        }

        public override void ResetCurrentSignature()
        {
            SelectedSignatureId = 0;
        }

        /// <summary>
        /// Chooses in tiers and stops at the first non-empty one. Tier one is this account's exact
        /// purpose with the requested language (any language when languageId is 0). Tier two is
        /// purpose-less signatures with that language, tier three is exact-purpose signatures with
        /// no language, and the last tier is all signatures. Example: languageId 5; A has purpose
        /// 0, language 5, NodeOrder 2; B has the exact purpose, language 0, NodeOrder 1. Tier one
        /// skips B for its language and tier two takes A, so A wins despite B's lower order.
        /// Returns 0 only when there are no signatures.
        /// </summary>
        private long GetBestPossibleSignature(long languageId)
        {
            long bestMatch = 0;

            List<long> signaturesToProcess = new List<long>();

            long exactMatchPurpose = GetSignaturePurposeId(Purpose);

            // strict purpose (specific purpose)
            foreach (var signature in this.Signatures)
            {
                if (signature.Value.PurposeId == exactMatchPurpose)
                {
                    if (languageId != 0)
                    {
                        if (signature.Value.LanguageId != languageId)
                        {
                            continue;
                        }
                    }

                    signaturesToProcess.Add(signature.Key);
                }
            }

            // purpose does not matter
            if (signaturesToProcess.Count == 0)
            {
                foreach (var signature in this.Signatures)
                {
                    if (signature.Value.PurposeId == 0)
                    {
                        if (languageId != 0)
                        {
                            if (signature.Value.LanguageId != languageId)
                            {
                                continue;
                            }
                        }

                        signaturesToProcess.Add(signature.Key);
                    }
                }
            }

            if (signaturesToProcess.Count == 0)
            {
                foreach (var signature in this.Signatures)
                {
                    if (signature.Value.PurposeId == exactMatchPurpose)
                    {
                        if (signature.Value.LanguageId == 0)
                        {
                            signaturesToProcess.Add(signature.Key);
                        }
                    }
                }
            }

            // if now there are no matching signatures, consider any
            if (signaturesToProcess.Count == 0)
            {
                foreach (var signature in this.Signatures)
                {
                    signaturesToProcess.Add(signature.Key);
                }
            }

            // Within the chosen tier the lowest NodeOrder wins. The strict less-than keeps the
            // earlier id in dictionary order when NodeOrder values tie.
            if (signaturesToProcess.Count > 0)
            {
                bestMatch = signaturesToProcess[0];
                foreach (var signature in signaturesToProcess)
                {
                    if (Signatures[signature].NodeOrder < Signatures[bestMatch].NodeOrder)
                    {
                        bestMatch = signature;
                    }
                }
            }

            return bestMatch;
        }

        protected string ReplaceAnchorsAreaWithContent(
            string LayoutTemplate,
            string content,
            EmailLayoutPlaceholder placeholder,
            EmailFormat Context,
            Dictionary<string, byte[]> originalPictures)
        {
            // Null content becomes empty, so the area or placeholder is cleared rather than left
            // in place.
            if (content == null)
            {
                content = string.Empty;
            }

            if (Context == EmailFormat.Html)
            {
                var startIndex = LayoutTemplate.IndexOf(placeholder.StartAnchor, StringComparison.InvariantCultureIgnoreCase);
                var endIndex = LayoutTemplate.IndexOf(placeholder.EndAnchor, StringComparison.InvariantCultureIgnoreCase);
                // Both anchors must be present, with the end after the start; otherwise the HTML
                // template is returned unchanged. The merge itself works from anchor names, not
                // from the positions found here.
                if (startIndex > -1 && endIndex > startIndex)
                {
                    LayoutTemplate = FormattedTextConverter.MergeHtmlContentBetweenBookmarks(LayoutTemplate, placeholder.StartAnchorName, placeholder.EndAnchorName, content, placeholder.FormattingOption, originalPictures);
                }
            }
            else
            {
                string wordToReplace = "";
                // This compares references against the shared singleton's salutation. The
                // salutation is searched by its plain-text placeholder because
                // ReplacePlaceholdersWithAnchors put that text into plain-text layouts; other
                // placeholders are still in their layout form.
                if (placeholder == EmailLayoutPlaceholders.Instance.Salutation)
                {
                    // Note! This is a workaround for a known bug. The salutation has an exception to the rule of not encoding
                    // the plain text placeholders.
                    wordToReplace = placeholder.PlainTextPlaceholder;
                }
                else
                {
                    wordToReplace = placeholder.LayoutPlaceholder;
                }

                if (LayoutTemplate.IndexOf(wordToReplace, StringComparison.InvariantCultureIgnoreCase) > -1)
                {
                    // The search text is used as a case-insensitive regular expression pattern,
                    // and every match is replaced by the content.
                    LayoutTemplate = Regex.Replace(
                        LayoutTemplate,
                        wordToReplace,
                        content,
                        RegexOptions.IgnoreCase);
                }
            }

            return LayoutTemplate;
        }
    }
}
