/*
 * RichEditControl for remarks whose value is always read back as RTF. The constructor resolves the
 * interactive context, resource manager and spell checker from ContainerFactory. Init must then be
 * called to configure document options, load named text styles, set up the command manager and
 * spell checker, and subscribe the hyperlink and popup-menu handlers. The Remarks setter accepts
 * empty, BW2 HTML, RTF or plain text. The spell checker finds the word under the caret by scanning
 * characters on both sides of it against a fixed separator set.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using DevExpress.Utils.Menu;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraSpellChecker;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.SpellChecking;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using Nortavex.DocumentServer;
using Nortavex.Utils;

namespace Nortavex.Controls.TextEditor
{
    internal partial class RemarksEdit : RichEditControl, ITextEditControl, ISpellCheckableEditor
    {
        private readonly IInteractiveContext interactiveContext;
        private readonly IResourceManager resourceManager;
        private readonly string defaultStyleName;
        private readonly RemarksEditCommandManager commandManager;
        private readonly IEditorSpellChecker editorSpellChecker;
        /// <summary>
        /// Filled by InitStyles from FormattedTextConverter and keyed by style name; it is read by
        /// GetStyleValue, SetDocumentStyle and ApplyStyle.
        /// </summary>
        private readonly IDictionary<string, TextStyle> textStyles = new Dictionary<string, TextStyle>();

        public RemarksEdit()
            : base()
        {
            this.interactiveContext = ContainerFactory.GetItem<IInteractiveContext>(null);
            this.resourceManager = ContainerFactory.GetItem<IResourceManager>(null);
            // Style applied as the document default and again after BW2 HTML is loaded.
            this.defaultStyleName = "p";

            this.commandManager = new RemarksEditCommandManager(this.interactiveContext, this.resourceManager);
            this.editorSpellChecker = ContainerFactory.GetItem<IEditorSpellChecker>(null);
        }

        /// <summary>
        /// The getter always returns RTF, whatever format the setter received.
        /// </summary>
        public string Remarks
        {
            get
            {
                return RtfText;
            }
            set
            {
                LoadRtfText(value);
            }
        }

        public bool IsHyperlinksActive
        {
            get
            {
                return true;
            }
        }

        ISpellChecker ISpellCheckableEditor.SpellChecker
        {
            get
            {
                return base.SpellChecker;
            }
            set
            {
                base.SpellChecker = value;
            }
        }

        /// <summary>
        /// Call once per instance: InitStyles uses Dictionary.Add, which throws for a style name
        /// already present. Options are set inside BeginUpdate/EndUpdate, and styles are applied
        /// only after that.
        /// </summary>
        public void Init()
        {
            BeginUpdate();

            try
            {
                this.interactiveContext.SetComponent(this);
                ActiveViewType = RichEditViewType.Simple;
                Options.DocumentCapabilities.Bookmarks = DevExpress.XtraRichEdit.DocumentCapability.Enabled;
                Options.DocumentCapabilities.HeadersFooters = DevExpress.XtraRichEdit.DocumentCapability.Disabled;
                Options.DocumentCapabilities.Sections = DevExpress.XtraRichEdit.DocumentCapability.Disabled;
                Options.DocumentSaveOptions.DefaultFormat = DocumentFormat.Html;
                Options.Import.Html.AsyncImageLoading = false;
                Options.Export.Html.Encoding = Encoding.UTF8;
                Options.Export.Html.EmbedImages = false;
                Options.Export.Html.HtmlNumberingListExportFormat = DevExpress.XtraRichEdit.Export.Html.HtmlNumberingListExportFormat.HtmlFormat;
                Options.Export.Mht.HtmlNumberingListExportFormat = DevExpress.XtraRichEdit.Export.Html.HtmlNumberingListExportFormat.HtmlFormat;
                Options.HorizontalRuler.Visibility = RichEditRulerVisibility.Hidden;
                Options.VerticalRuler.Visibility = RichEditRulerVisibility.Hidden;
                Options.MailMerge.KeepLastParagraph = false;
                Options.VerticalScrollbar.Visibility = RichEditScrollbarVisibility.Auto;
                Options.HorizontalScrollbar.Visibility = RichEditScrollbarVisibility.Auto;
                Options.Hyperlinks.ShowToolTip = false;
                Options.SpellChecker.AutoDetectDocumentCulture = false;
                // Pixel layout makes the padding set below a two-pixel left margin.
                LayoutUnit = DocumentLayoutUnit.Pixel;
                BorderStyle = BorderStyles.NoBorder;
                ShowCaretInReadOnly = true;

                Views.SimpleView.Padding = new DevExpress.Portable.PortablePadding(2, 0, 0, 0);
                LookAndFeel.SetFlatStyle();
            }
            finally
            {
                EndUpdate();
            }
            InitStyles();
            this.commandManager.Init(this);
            this.editorSpellChecker.Init(this, this.resourceManager, this.interactiveContext);
            this.HyperlinkClick += OnHyperlinkClick;
            this.PopupMenuShowing += OnPopupMenuShowing;
        }

        public Control GetControl()
        {
            return this;
        }

        /// <summary>
        /// Dictionary loading starts only once the window handle exists; as an async void override
        /// it returns to WinForms before loading finishes.
        /// </summary>
        protected async override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            await this.interactiveContext.ExecuteAsInteractiveAsync(async (i) =>
            {
                await this.editorSpellChecker.LoadDictionary(i, null);
            });
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // The command manager receives the full key data after the base editor has processed
            // the key.
            this.commandManager.ExecuteCommand(this, e.KeyData);
        }

        private void OnPopupMenuShowing(object sender, PopupMenuShowingEventArgs e)
        {
            // The default menu is discarded each time and rebuilt with spell-checker items first,
            // then editor commands.
            e.Menu.Items.BeginUpdate();
            try
            {
                e.Menu.Items.Clear();
                foreach (var item in this.editorSpellChecker.GetContextMenuItems(this.ReadOnly))
                {
                    e.Menu.Items.Add(item);
                }
                foreach (var item in commandManager.GetContextMenuItems(this))
                {
                    e.Menu.Items.Add(item);
                }
                if (e.Menu.Items.Count > 0)
                {
                    // Stops the first item from drawing a separator at the top of the menu.
                    e.Menu.Items[0].BeginGroup = false;
                }
            }
            finally
            {
                e.Menu.Items.EndUpdate();
            }
        }

        private void OnHyperlinkClick(object sender, HyperlinkClickEventArgs e)
        {
            // Default navigation is always suppressed: a plain click does nothing, and only
            // Ctrl+click follows the link.
            e.Handled = true;
            if (!e.Control)
            {
                return;
            }
            // An anchor selects and scrolls to the matching bookmark; an unknown anchor does
            // nothing and never falls back to the URI.
            if (!e.Hyperlink.Anchor.IsEmpty())
            {
                Bookmark bookmark = Document.Bookmarks[e.Hyperlink.Anchor];
                if (bookmark != null)
                {
                    Document.Bookmarks.Select(bookmark);
                    ScrollToCaret();
                }
                return;
            }
            this.interactiveContext.OpenHyperlink(e.Hyperlink.NavigateUri);
        }

        /// <summary>
        /// Returns null for an unknown element name.
        /// </summary>
        public TextStyle GetStyleValue(string element)
        {
            TextStyle result;
            if (!textStyles.TryGetValue(element, out result))
            {
                return null;
            }
            return result;
        }

        /// <summary>
        /// Example: in "ab cd ef" with the caret at 3, the end scan stops at the space at 5 and the
        /// start scan at 3, giving Start 3, Length 2, Word "cd". With the caret on a separator,
        /// start equals end and the result is null. Any exception also yields null.
        /// </summary>
        public TextEditorWord GetWordInfo()
        {
            TextEditorWord result = null;
            try
            {
                int pos = Document.CaretPosition.ToInt();
                int end = Document.Range.End.ToInt();
                int wordEnd = GetWordEndIndex(pos, end);
                int wordStart = GetWordStartIndex(pos);
                if (wordEnd > wordStart)
                {
                    result = new TextEditorWord();
                    result.Start = wordStart;
                    result.Length = wordEnd - wordStart;
                    result.Word = Document.GetText(Document.CreateRange(result.Start, result.Length));
                }
            }
            catch
            {
            }
            return result;
        }

        public void ReplaceText(int start, int length, string value)
        {
            Document.BeginUpdate();
            try
            {
                DocumentRange range = Document.CreateRange(start, length);
                Document.Replace(range, value);
            }
            finally
            {
                Document.EndUpdate();
            }
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            // Any text change is reported as a change of Remarks.
            RaisePropertyChanged(nameof(Remarks));
        }

        protected override void Dispose(bool disposing)
        {
            // Base disposal runs first. The context and spell checker are released only on
            // explicit disposal, not from a finalizer.
            base.Dispose(disposing);
            if (!disposing)
            {
                return;
            }
            this.interactiveContext?.Dispose();
            this.editorSpellChecker?.Dispose();
            this.HyperlinkClick -= this.OnHyperlinkClick;
        }

        private static readonly HashSet<char> wordSeparators = new HashSet<char>()
        {
            ' ', '\t', '\n', '\r', ',', '.', '-', '(', ')', '{', '}', '[', ']', '"', '\'', '<', '>', ':', ';', '\\',  '/'
        };

        private int GetWordEndIndex(int position, int endPosition)
        {
            // Returns the exclusive end: the first separator at or after the caret. GetCharacter
            // maps empty text to a space, so running past the text also stops the scan.
            while (position <= endPosition && !wordSeparators.Contains(GetCharacter(position)))
            {
                position++;
            }
            return position;
        }

        private char GetCharacter(int position)
        {
            DocumentRange range = Document.CreateRange(position, 1);
            string text = Document.GetText(range);
            if (!string.IsNullOrEmpty(text))
            {
                return text[0];
            }
            return ' ';
        }

        private int GetWordStartIndex(int position)
        {
            int result = position;
            // result trails position, so it ends at the leftmost non-separator; if the caret
            // character is itself a separator, result stays at the caret.
            while (position >= 0 && !wordSeparators.Contains(GetCharacter(position)))
            {
                result = position;
                position--;
            }
            return result;
        }

        private void LoadRtfText(string content)
        {
            // Empty content clears the document. BW2 HTML is converted to RTF and the default
            // style is forced over it. Content that is not RTF is loaded as plain text, and RTF is
            // loaded unchanged.
            if (content.IsEmpty())
            {
                RtfText = null;
                return;
            }
            if (FormattedTextConverter.IsBW2Html(content))
            {
                RtfText = FormattedTextConverter.ConvertBW2HtmlToRtf(content);
                ApplyStyle(this.defaultStyleName);
                return;
            }
            if (!FormattedTextConverter.IsRtf(content))
            {
                Text = content;
                return;
            }
            RtfText = content;
        }

        private void InitStyles()
        {
            IEnumerable<TextStyle> styles = FormattedTextConverter.GetStyles();
            if (!styles.IsEmpty())
            {
                foreach (TextStyle style in styles)
                {
                    textStyles.Add(style.Name, style);
                }
            }
            SetDocumentStyle(this.defaultStyleName);
            ApplyStyle(this.defaultStyleName);
        }

        /// <summary>
        /// Sets the defaults used for newly typed text; an unknown name leaves them untouched.
        /// </summary>
        private void SetDocumentStyle(string name)
        {
            TextStyle style;
            if (!textStyles.TryGetValue(name, out style))
            {
                return;
            }
            Document.DefaultCharacterProperties.FontName = style.FontName;
            Document.DefaultCharacterProperties.FontSize = style.FontSize;
            Document.DefaultCharacterProperties.Bold = style.Bold;
            Document.DefaultCharacterProperties.Italic = style.Italic;
            // Underline is only ever switched on; a style without underline leaves the current
            // setting as it is.
            if (style.Underline)
            {
                Document.DefaultCharacterProperties.Underline = UnderlineType.Single;
            }
            Document.DefaultCharacterProperties.ForeColor = style.Color;
            Document.DefaultCharacterProperties.BackColor = style.BackColor;

            // The cast assumes TextAlign has the same numeric values as ParagraphAlignment; a
            // missing TextIndent becomes 0.
            Document.DefaultParagraphProperties.Alignment = (ParagraphAlignment)style.TextAlign;
            Document.DefaultParagraphProperties.LeftIndent = (float)style.TextIndent.GetValueOrDefault();
        }

        /// <summary>
        /// Overwrites character and paragraph formatting across the whole document, so any mixed
        /// formatting is lost.
        /// </summary>
        private void ApplyStyle(string name)
        {
            TextStyle style;
            if (!textStyles.TryGetValue(name, out style))
            {
                return;
            }
            CharacterProperties characters = Document.BeginUpdateCharacters(Document.Range);
            try
            {
                characters.FontName = style.FontName;
                characters.FontSize = style.FontSize;
                characters.Bold = style.Bold;
                characters.Italic = style.Italic;
                if (style.Underline)
                {
                    characters.Underline = UnderlineType.Single;
                }
                characters.ForeColor = style.Color;
                characters.BackColor = style.BackColor;
            }
            finally
            {
                Document.EndUpdateCharacters(characters);
            }

            ParagraphProperties paragraphs = Document.BeginUpdateParagraphs(Document.Range);
            try
            {
                paragraphs.Alignment = (ParagraphAlignment)style.TextAlign;
                paragraphs.LeftIndent = (float)style.TextIndent.GetValueOrDefault();
            }
            finally
            {
                Document.EndUpdateParagraphs(paragraphs);
            }
        }
    }
}
