namespace Nortavex.Controls.TextEditor.TextEditorCommands
{
    using System;
    using System.Collections.Generic;
    using DevExpress.XtraRichEdit;
    using DevExpress.XtraRichEdit.API.Native;
    using Nortavex.BW2Client.Extensions;
    using Nortavex.Utils;

    /// <summary>
    /// Command that changes hyperlink.
    /// </summary>
    public class RichEditorEditHyperlinkCommand : TextEditorHyperlinkCommandBase
    {
        private readonly IInteractiveContext interactiveContext;
        private readonly IDictionary<string, Func<Hyperlink, HyperlinkValue>> hyperlinkValuesFactories;

        /// <summary>
        /// Initializes a new instance of the <see cref="RichEditorEditHyperlinkCommand"/> class.
        /// </summary>
        /// <param name="control">The text editor control.</param>
        /// <param name="owner">The text editor.</param>
        /// <param name="interactiveContext">The interactive context.</param>
        public RichEditorEditHyperlinkCommand(IRichEditControl control, ITextEditControl owner, IInteractiveContext interactiveContext)
            : base(control, owner)
        {
            this.interactiveContext = interactiveContext;
            // Chooses the value kind from the URI scheme; http and https both become URL values.
            this.hyperlinkValuesFactories = new Dictionary<string, Func<Hyperlink, HyperlinkValue>>
            {
                { Uri.UriSchemeHttp,   this.CreateUrlHyperlinkValue },
                { Uri.UriSchemeHttps,  this.CreateUrlHyperlinkValue },
                { Uri.UriSchemeMailto, link => this.CreateHyperlinkValue<EmailHyperlinkValue>(link) },
                { Uri.UriSchemeFile,   link => this.CreateHyperlinkValue<FileHyperlinkValue>(link) },
            };
        }

        /// <summary>
        /// If the value is true, the command is executed. Otherwise, the command will not be executed.
        /// </summary>
        public override bool CanExecute()
        {
            return this.GetHyperlinkUnderCaretOrInSelection() != null;
        }

        /// <summary>
        /// Performs operation that is necessary when command is executed.
        /// </summary>
        public override void Execute()
        {
            this.interactiveContext.ExecuteAsInteractive<IHyperlinkInteractive>(interactive =>
            {
                // The hyperlink is looked up again inside the callback in case it is gone by the
                // time the interactive runs; if none is found, nothing happens.
                var currentHyperlink = GetHyperlinkUnderCaretOrInSelection();
                if (currentHyperlink == null)
                {
                    return;
                }

                SelectHyperlinkRequest request = GetSelectHyperlinkRequest();
                HyperlinkInfo data = this.GetHyperlinkInfo(currentHyperlink, request.Text);
                // A false result means the user cancelled, and the document is left unchanged.
                if (!interactive.ChangeHyperlink(request, data))
                {
                    return;
                }

                this.Control.Document.BeginUpdate();
                try
                {
                    // The hyperlink's range text is replaced with the edited text inside an update
                    // block, before the link's properties are updated; read-only text (an image in
                    // the selection) is kept, since replacing it would remove the image.
                    if (!request.IsTextReadOnly)
                    {
                        this.Control.Document.Replace(currentHyperlink.Range, data.Text);
                    }
                }
                finally
                {
                    this.Control.Document.EndUpdate();
                }

                this.UpdateHyperlink(currentHyperlink, data);
            });
        }

        private HyperlinkInfo GetHyperlinkInfo(Hyperlink hyperlink, string text)
        {
            var linkInfo = new HyperlinkInfo { Text = text, Tooltip = hyperlink.ToolTip };
            // Links to an anchor are checked first; their navigate address is not examined.
            if (!hyperlink.Anchor.IsEmpty())
            {
                linkInfo.LinkValue = new AnchorHyperlinkValue { Value = hyperlink.Anchor };
                return linkInfo;
            }

            var link = hyperlink.NavigateUri;
            // Relative or malformed addresses fail TryCreate and fall back to a URL value.
            var currentUri = Uri.TryCreate(link, UriKind.Absolute, out Uri uri) ? uri : null;
            if (currentUri == null || currentUri.Scheme.IsEmpty())
            {
                linkInfo.LinkValue = this.CreateUrlHyperlinkValue(hyperlink);
                return linkInfo;
            }

            // An absolute address with a scheme missing from the table, for example ftp, is also
            // treated as a URL.
            if (!this.hyperlinkValuesFactories.TryGetValue(currentUri.Scheme, out Func<Hyperlink, HyperlinkValue> getLinkValue))
            {
                linkInfo.LinkValue = this.CreateUrlHyperlinkValue(hyperlink);
                return linkInfo;
            }

            linkInfo.LinkValue = getLinkValue(hyperlink);
            return linkInfo;
        }

        private UrlHyperlinkValue CreateUrlHyperlinkValue(Hyperlink hyperlink)
        {
            return new UrlHyperlinkValue
            {
                Value = hyperlink.NavigateUri,
                IsNewWindow = !hyperlink.Target.IsEmpty() && hyperlink.Target.Equals("_blank")
            };
        }

        private TValue CreateHyperlinkValue<TValue>(Hyperlink hyperlink) 
            where TValue : HyperlinkValue, new()
        {
            return new TValue { Value = hyperlink.NavigateUri };
        }
    }
}
