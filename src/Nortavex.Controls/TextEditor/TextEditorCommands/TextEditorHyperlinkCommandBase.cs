/*
 * Shared base for the hyperlink commands of the text editor. Execution always bypasses the UI
 * state: ForceExecute simply calls Execute, and UpdateUIStateCore leaves the state untouched.
 * Derived commands use GetHyperlinkUnderCaretOrInSelection to find an existing link and
 * GetSelectHyperlinkRequest to prefill a link dialog from the current selection. They use
 * UpdateHyperlink to copy a dialog result onto a link.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Utils;
using DevExpress.Utils;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;
using DevExpress.XtraRichEdit.Services;
using DevExpress.XtraRichEdit.Localization;
using DevExpress.Office.Services;
using DevExpress.Office.Services.Implementation;
using DevExpress.Office.Utils;
using DevExpress.Utils.Commands;

namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using OblaTec.BW2Browser.BusinessObjects;

    public abstract class TextEditorHyperlinkCommandBase : RichEditCommand
    {
        /// <summary>
        /// Owning editor; its IsHyperlinksActive flag decides whether any hyperlink lookup is done
        /// at all.
        /// </summary>
        protected ITextEditControl m_Owner;

        /// <summary>
        /// Shared with derived commands, which log their failures through it.
        /// </summary>
        protected static TraceSource tsControls = new TraceSource("Client.Controls");
        
        public TextEditorHyperlinkCommandBase(IRichEditControl control, ITextEditControl owner)
            : base(control)
        {
            m_Owner = owner;
        }

        public override void ForceExecute(ICommandUIState state)
        {
            // The supplied UI state is ignored, so the command runs even when its UI state would
            // say it is disabled.
            Execute();
        }

        protected override void UpdateUIStateCore(ICommandUIState state)
        {
        }

        public override XtraRichEditStringId DescriptionStringId
        {
            // Returns the enum's zero value instead of a localized description; the caption below
            // does the same.
            get { return 0; }
        }

        public override XtraRichEditStringId MenuCaptionStringId
        {
            get { return 0; }
        }

        protected Hyperlink GetHyperlinkUnderCaretOrInSelection()
        {
            // With hyperlinks inactive the method returns null, so callers treat the document as
            // having no links.
            if (!m_Owner.IsHyperlinksActive)
                return null;

            // First pass: the first link in document order whose range holds the caret wins.
            foreach (Hyperlink hyperlink in Control.Document.Hyperlinks)
            {
                if (hyperlink.Range.Contains(Control.Document.CaretPosition))
                {
                    return hyperlink;
                }
            }

            // Second pass, only for a non-empty selection: any overlap counts. For a link over
            // 10–20, a selection 5–12 matches through its end, and a selection 5–25 matches
            // through the link's start.
            if (Control.Document.Selection.Length > 0)
            {
                foreach (Hyperlink hyperlink in Control.Document.Hyperlinks)
                {
                    if (hyperlink.Range.Contains(Control.Document.Selection.Start)
                        || hyperlink.Range.Contains(Control.Document.Selection.End)
                        || Control.Document.Selection.Contains(hyperlink.Range.Start)
                        || Control.Document.Selection.Contains(hyperlink.Range.End))
                    {
                        return hyperlink;
                    }
                }
            }
            return null;
        }

        protected SelectHyperlinkRequest GetSelectHyperlinkRequest()
        {
            // Text comes from the selection and is made read-only whenever the selection holds
            // images. Anchors exclude bookmarks ending in "_begin" or "_end", ignoring case.
            // Grouping by lower-case name keeps ToDictionary from throwing on names that differ
            // only in case: "Intro" and "INTRO" become one key "intro" mapped to whichever came
            // first.
            return new SelectHyperlinkRequest
            {
                Text = Control.Document.GetText(Control.Document.Selection),
                IsTextReadOnly = !Control.Document.Images.Get(Control.Document.Selection).IsEmpty(),
                Anchors = Control.Document.Bookmarks
                    .Where(anchor => !anchor.Name.EndsWithInvariantCultureIgnoreCase("_begin") && !anchor.Name.EndsWithInvariantCultureIgnoreCase("_end"))
                    .GroupBy(k => k.Name.ToLower(CultureInfo.InvariantCulture))
                    .ToDictionary(
                        k => k.Key, 
                        v => v.First().Name)
            };
        }

        protected void UpdateHyperlink(Hyperlink hyperlink, HyperlinkInfo info)
        {
            // Type patterns never match null, so a null LinkValue falls through to the default
            // branch and throws.
            switch (info.LinkValue)
            {
                case UrlHyperlinkValue urlValue:
                    hyperlink.NavigateUri = urlValue.Value;
                    // When IsNewWindow is false, Target is not touched and keeps whatever value
                    // the link already had.
                    if (urlValue.IsNewWindow)
                    {
                        hyperlink.Target = "_blank";
                    }
                    break;
                case EmailHyperlinkValue emailValue:
                    hyperlink.NavigateUri = emailValue.Value;
                    break;
                case AnchorHyperlinkValue anchorValue:
                    hyperlink.Anchor = anchorValue.Value;
                    break;
                case FileHyperlinkValue fileValue:
                    hyperlink.NavigateUri = fileValue.Value;
                    break;
                default:
                    // Thrown before the tooltip is assigned, so an unknown link type leaves the
                    // tooltip unchanged.
                    throw new ArgumentOutOfRangeException("LinkValue");
            }

            hyperlink.ToolTip = info.Tooltip;
        }
    }
}
