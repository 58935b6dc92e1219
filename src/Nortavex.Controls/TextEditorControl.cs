/*
 * Wraps a rich-edit control as an abstract property editor that loads and exports HTML, RTF and
 * plain text, with styles, hyperlinks, bookmarks, images, spell checking and suggestion popups.
 * The constructor creates a per-instance temp folder, then InitControl builds the editor, hooks
 * its events and sets up shortcuts, commands and the context menu in a fixed order. Loading and
 * inserting methods detect the content format with FormattedTextConverter and pick the matching
 * import path. Key presses and context-menu clicks are turned into command keys and run through
 * m_CommandManager. An intellisense service is created on first appearance if the container
 * supplies a start token, and the explicit interface members give it caret, text and
 * screen-position access. OnDispose unhooks every handler, disposes owned parts and deletes the
 * temp folder.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using DevExpress.Portable;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export.Html;
using DevExpress.XtraRichEdit.Services;
using Nortavex.Controls.TextEditor;
using Nortavex.Controls.TextEditor.Dialogs;
using Nortavex.Controls.TextEditor.Services;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using Nortavex.DocumentServer;
using DevExpress.Data;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Controls
{
    /// <summary>
    /// Subclasses supply the remaining abstract members and can override the virtual init, load and
    /// event hooks; most members here assume the editor was created by InitRichEdit.
    /// </summary>
    public abstract class TextEditorControl :
       TextEditorControlBase,
       IPropertyControl,
       ICaptionControl,
       IIntellisenseTextControl
    {
        /// <summary>
        /// Stays null until InitRichEdit runs, and is set back to null after a failed
        /// initialization or in OnDispose; members that check TextEditor for null treat that as "no
        /// editor".
        /// </summary>
        protected RichEditControl m_TextEditor            = null;
        protected TextEditorCommandManager m_CommandManager = null;
        /// <summary>
        /// A folder unique to this instance, named with a new GUID under Application.DataPath;
        /// OnDispose removes it through ClearTempPath(true).
        /// </summary>
        protected String m_TempPath                         = "";
        /// <summary>
        /// Subfolder of m_TempPath, created in the constructor before the editor is built.
        /// </summary>
        protected String m_ImagePath                        = "";
        protected bool m_HyperlinksActive                    = false;
        protected VNextHtmlToPrimeHtmlConvertService m_VNextHtmlToPrimeHtmlConvertService;
        /// <summary>
        /// Remains null unless OnAppear finds on first appearance that the container supports
        /// suggestions; every use is guarded by a null check.
        /// </summary>
        private IntellisenseService intellisenseService;


        public RichEditControl TextEditor
        {
            get
            {
                return m_TextEditor;
            }
        }

        public String TempPath
        {
            get
            {
                return m_TempPath;
            }
        }

        public String ImagePath
        {
            get
            {
                return m_ImagePath;
            }
        }

        public string KeepInlinePictures
        { get; set; }

        //Method for download pictures from HTTP(S) links
        static TextEditorControl()
        {
            // A static constructor runs once per application domain, so the handler is attached a
            // single time for all instances; being static, it holds no reference to any editor.
            AsyncDownloadPolicy.ConfigureHttpClient += AsyncDownloadPolicy_ConfigureHttpClient;
        }

        /// <summary>
        /// Adds a fixed User-Agent header to each HTTP client configured through this event, which
        /// is used when images referenced by URL are downloaded.
        /// </summary>
        static void AsyncDownloadPolicy_ConfigureHttpClient(object sender, AsyncDownloadPolicy.ConfigureHttpClientEventArgs e)
        {
            e.Client.DefaultRequestHeaders.Add("User-Agent", "Nortavex Prime");
        }


        /// <summary>
        /// Reports false when there is no editor, for example after a failed initialization or
        /// after disposal.
        /// </summary>
        public override Boolean Modified
        {
            get
            {
                if (TextEditor != null)
                {
                    return TextEditor.Modified;
                }
                else
                {
                    return false;
                }
            }
            set
            {
                if (TextEditor != null)
                {
                    // The try/finally keeps BeginUpdate and EndUpdate paired even if the
                    // assignment throws, so the editor is never left frozen.
                    TextEditor.BeginUpdate();
                    try
                    {
                        TextEditor.Modified = value;
                    }
                    finally
                    {
                        TextEditor.EndUpdate();
                    }
                }
            }
        }

        public bool HyperlinksActive
        {
            get
            {
                return m_HyperlinksActive;
            }
            set
            {
                // The field only changes when the value differs and an editor exists, so
                // m_HyperlinksActive always matches the last capability actually written to the
                // editor; setting it while there is no editor has no effect.
                if (m_HyperlinksActive != value && (TextEditor != null))
                {
                    m_HyperlinksActive = value;
                    if (m_HyperlinksActive == true)
                    {
                        TextEditor.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Enabled;
                    }
                    else
                    {
                        TextEditor.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Disabled;
                    }
                }
            }
        }

        public override bool IsHyperlinksActive
        {
            get { return HyperlinksActive; }
        }

        public TextEditorControl(ControlContainer c)
            : base(c)
        {
            // For example, with DataPath "C:\Data" this gives "C:\Data\Temp\Edit\<guid>", and
            // images go to "C:\Data\Temp\Edit\<guid>\Temp_files".
            m_TempPath                            = System.IO.Path.Combine(Application.DataPath, @"Temp\Edit\" + Guid.NewGuid());
            m_ImagePath                           = m_TempPath + @"\Temp_files";
            m_VNextHtmlToPrimeHtmlConvertService  = new VNextHtmlToPrimeHtmlConvertService();

            // Any exception from creating the folder or from InitControl is logged instead of
            // rethrown; the partly built editor and spell checker are disposed and nulled, so the
            // control continues to exist without an editor.
            try
            {
                if (!Directory.Exists(m_ImagePath))
                {
                    Directory.CreateDirectory(m_ImagePath);
                }

                InitControl();
            }
            catch(Exception e)
            {
                if(TextEditor != null)
                {
                    TextEditor.AllowDrop = false;
                    TextEditor.Dispose();
                    m_TextEditor  = null;
                }

                if(m_SpellCheckerWrapper != null)
                {
                    m_SpellCheckerWrapper.Dispose();
                    m_SpellCheckerWrapper = null;
                }

                tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to initialize text editor {0}", e);
            }
        }

        /// <summary>
        /// The order matters: styles are imported before InitRichEdit, whose SetDefaultStyle and
        /// ApplyDefaultStyle look names up in m_Styles; the editor must exist before
        /// SetInnerControl, InitShortcuts (which removes editor shortcuts) and InitCommands (which
        /// receives TextEditor).
        /// </summary>
        protected virtual void InitControl()
        {
            InitLocalization();
            ImportDefaultStyles();
            InitRichEdit();

            SetInnerControl(TextEditor);
            InitShortcuts();
            InitCommands();
            InitContextMenu();
        }

        protected virtual void InitRichEdit()
        {
            m_TextEditor = new RichEditControl();

            // All options are set inside one BeginUpdate/EndUpdate pair, so the editor applies
            // them together instead of reacting to each one.
            TextEditor.BeginUpdate();
            TextEditor.ActiveViewType                           = RichEditViewType.Simple;
            TextEditor.Name                                     = GetType().ToString();
            TextEditor.Options.DocumentCapabilities.Bookmarks   = DocumentCapability.Enabled;
            TextEditor.Options.DocumentCapabilities.HeadersFooters = DocumentCapability.Disabled;
            TextEditor.Options.DocumentCapabilities.Sections = DocumentCapability.Disabled;
            TextEditor.Options.DocumentSaveOptions.DefaultFormat = DocumentFormat.Html;           //Set format before loading html
            // With synchronous image loading, images referenced by imported HTML are fetched
            // during LoadDocument, so the document is complete when the load call returns.
            TextEditor.Options.Import.Html.AsyncImageLoading = false;
            TextEditor.Options.Export.Html.Encoding = System.Text.Encoding.UTF8;
            // Exported HTML refers to image files instead of embedding the image data inline.
            TextEditor.Options.Export.Html.EmbedImages = false;
            TextEditor.Options.Export.Html.HtmlNumberingListExportFormat = HtmlNumberingListExportFormat.PlainTextFormat;
            TextEditor.Options.Export.Mht.HtmlNumberingListExportFormat = HtmlNumberingListExportFormat.PlainTextFormat;
            TextEditor.Options.HorizontalRuler.Visibility                 = RichEditRulerVisibility.Hidden;
            TextEditor.Options.VerticalRuler.Visibility                   = RichEditRulerVisibility.Hidden;
            TextEditor.Options.MailMerge.KeepLastParagraph                = false;
            TextEditor.Options.VerticalScrollbar.Visibility = RichEditScrollbarVisibility.Auto;
            TextEditor.Options.HorizontalScrollbar.Visibility = RichEditScrollbarVisibility.Auto;
            TextEditor.Options.Hyperlinks.ShowToolTip                     = false;
            // The built-in popup menu is turned off because OnMouseUp shows this control's own
            // context menu on right-click.
            TextEditor.Options.Behavior.ShowPopupMenu                     = DocumentCapability.Disabled;
            TextEditor.Options.SpellChecker.AutoDetectDocumentCulture     = false;

            TextEditor.LayoutUnit                                         = DocumentLayoutUnit.Pixel;
            TextEditor.BorderStyle                                        = BorderStyles.NoBorder;
            TextEditor.ShowCaretInReadOnly = true;
            TextEditor.Views.SimpleView.Padding                           = new PortablePadding(2, 0, 0, 0);
            TextEditor.LookAndFeel.SetFlatStyle();
            // Each handler hooked here is unhooked again in OnDispose; if a handler is added or
            // removed, both lists must be kept in step.
            TextEditor.HyperlinkClick                                     += new HyperlinkClickEventHandler(OnHyperlinkClick);
            TextEditor.MouseUp                                            += OnMouseUp;
            TextEditor.MouseClick                                         += new MouseEventHandler(OnMouseClick);
            TextEditor.KeyDown                                            += OnKeyDown;
            TextEditor.KeyPress                                           += new KeyPressEventHandler(OnKeyPress);
            TextEditor.KeyUp                                              += new KeyEventHandler(OnKeyUp);

            TextEditor.BeforeExport                                       += OnBeforeExport;
            TextEditor.DocumentLoaded                                     += OnTextEditorDocumentLoaded;
            TextEditor.SelectionChanged                                   += OnSelectionChanged;

            TextEditor.DragEnter                                          += OnDragEnter;
            TextEditor.DragOver                                           += OnDragOver;
            TextEditor.DragDrop                                           += OnDragDrop;

            // The default style is set as the document default and also applied to the still-empty
            // document, so the first typed text already uses it.
            SetDefaultStyle();
            ApplyDefaultStyle();
            TextEditor.EndUpdate();

            // Reset after EndUpdate, so the initial setup and styling do not count as a user
            // change.
            TextEditor.Modified                                           = false;

            // Runs last, after the editor's options and events are in place.
            ReplaceCommandService();
        }

        /// <summary>
        /// Each pair maps a local key, used when building menu items, to a localization resource
        /// name; lookups such as m_Localization["spellcheck"] must use the keys exactly as spelled
        /// here.
        /// </summary>
        protected override void InitLocalization()
        {
            base.InitLocalization();

            AddLocalization("none",            "None");
            AddLocalization("ignore",          "SpellChecker_Ignore");
            AddLocalization("add",             "SpellChecker_Add");
            AddLocalization("addGlobal",       "SpellChecker_AddGlobal");
            AddLocalization("noSuggestions",   "SpellChecker_NoSuggestions");
            AddLocalization("aligment",        "Format_Align");
            AddLocalization("undo",            "Undo");
            AddLocalization("redo",            "Redo");
            AddLocalization("cut",             "Cut");
            AddLocalization("copy",            "Copy");
            AddLocalization("paste",           "Paste");
            AddLocalization("incIndent",       "Format_Indent");
            AddLocalization("decIndent",       "Format_Outdent");
            AddLocalization("paragraph",       "Format_Paragraph");
            AddLocalization("font",            "Font");
            AddLocalization("fontColor",       "Format_Font_Color");
            AddLocalization("fontBackColor",   "Format_Back_Color");
            AddLocalization("leftAlign",       "Format_Align_Left");
            AddLocalization("centerAlign",     "Format_Align_Center");
            AddLocalization("rightAlign",      "Format_Align_Right");
            AddLocalization("justifyAlign",    "Format_Align_Full");
            AddLocalization("bold",            "Format_Font_Bold");
            AddLocalization("italic",          "Format_Font_Italic");
            AddLocalization("underline",       "Format_Font_Underline");
            AddLocalization("bullets",         "Format_Bullets");
            AddLocalization("numbering",       "Format_Numbering");
            AddLocalization("insertImage",     "InsertImage");
            AddLocalization("insertTextBlock", "InsertTextBlock");
            AddLocalization("fromFile",        "InsertImageFromFileSystem");
            AddLocalization("fromDocMng",      "InsertImageFromDocumentManagement");
            AddLocalization("spellcheck",      "SpellCheckLanguage");
            AddLocalization("insertHyperlink", "InsertHyperlink");
            AddLocalization("deleteHyperlink", "DeleteHyperlink");
            AddLocalization("editHyperlink",   "EditHyperlink");
            AddLocalization("addAnchor","AddAnchor");
            AddLocalization("deleteAnchor", "DeleteAnchor");
        }

        private void ReplaceCommandService()
        {
            // The existing factory is fetched first and handed to the replacement; if none is
            // registered, nothing is replaced.
            IRichEditCommandFactoryService factoryService = TextEditor.GetService<IRichEditCommandFactoryService>();
            if (factoryService == null)
            {
                return;
            }

            // The old registration is removed before the new one is added, so only the replacement
            // is registered under this service type.
            TextEditor.RemoveService(typeof (IRichEditCommandFactoryService));
            TextEditor.AddService(typeof (IRichEditCommandFactoryService), new TextEditorCommandFactoryService(TextEditor, factoryService));
        }

        /// <summary>
        /// The flag is passed straight to Utils.ClearDir; OnDispose passes true, and the default of
        /// false is used otherwise.
        /// </summary>
        public void ClearTempPath(bool delete = false)
        {
            Utils.ClearDir(m_TempPath, delete);
        }

        /// <summary>
        /// Empty hook that subclasses can override to react when the selection moves.
        /// </summary>
        protected virtual void OnSelectionChanged(object sender, EventArgs e)
        { }

        /// <summary>
        /// Only file drops are handled here; the extension is lower-cased with the invariant
        /// culture, so "photo.PNG" falls into the image case, and files with other extensions are
        /// skipped without error.
        /// </summary>
        private void OnDragDrop(object sender, DragEventArgs e)
        {
            if(!e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                return;
            }

            try
            {
                foreach(String file in (String[])e.Data.GetData(DataFormats.FileDrop))
                {
                    string ext = Path.GetExtension(file).ToLower(CultureInfo.InvariantCulture);
                    switch(ext)
                    {
                        case ".ico":
                        case ".bmp":
                        case ".jpg":
                        case ".jpeg":
                        case ".gif":
                        case ".png":
                            // The whole file is read into a byte array and the image is built from
                            // a MemoryStream, so the file reader can be closed while the image
                            // keeps its own in-memory copy.
                            FileStream fs     = new FileStream(file, FileMode.Open);
                            BinaryReader br   = new BinaryReader(fs);
                            byte[] bytes      = br.ReadBytes(Convert.ToInt32(fs.Length));
                            br.Close();
                            MemoryStream strm = new MemoryStream(bytes);
                            DocumentImage img = TextEditor.Document.Images.Insert(TextEditor.Document.CaretPosition, Image.FromStream(strm));
                            // Scales by image DPI over screen DPI; a 300-DPI image on a 96-DPI
                            // editor gets 300 / 96 = 3.125, and a 96-DPI image gets 1.0.
                            img.ScaleX        = (float)img.Image.HorizontalResolution / TextEditor.DpiX;
                            img.ScaleY        = (float)img.Image.VerticalResolution / TextEditor.DpiY;
                            break;

                        case ".txt":
                        case ".doc":
                        case ".docx":
                            // Text and Word files are loaded into a separate document server, and
                            // that document's full range is inserted at the caret, which
                            // OnDragOver keeps under the mouse pointer.
                            RichEditDocumentServer srv = new RichEditDocumentServer();
                            srv.LoadDocument(file);
                            TextEditor.Document.BeginUpdate();
                            DocumentRange range        = TextEditor.Document.InsertDocumentContent(TextEditor.Document.CaretPosition, srv.Document.Range);
                            // Deletes the one character just before the end of the inserted range;
                            // for example, an insertion ending at offset 120 removes the character
                            // at 119.
                            DocumentRange r            = TextEditor.Document.CreateRange(range.End.ToInt() - 1, 1);
                            TextEditor.Document.Delete(r);
                            TextEditor.Document.EndUpdate();
                            break;

                        default:
                            break;
                    }
                }
            }
            finally
            {
                // OnDragEnter turns off the editor's built-in drop for file drags; the finally
                // turns it back on, even if reading or inserting a file throws, so later drags of
                // other data behave normally.
                TextEditor.Options.Behavior.Drop = DocumentCapability.Enabled;
            }
        }

        private void OnDragOver(object sender, DragEventArgs e)
        {
            if(!e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                return;
            }

            // The screen mouse position is converted to client pixels and then to document units,
            // which GetPositionFromPoint expects.
            Point user                        = DevExpress.Office.Utils.Units.PixelsToDocuments(TextEditor.PointToClient(System.Windows.Forms.Control.MousePosition), TextEditor.DpiX, TextEditor.DpiY);
            DocumentPosition pos              = TextEditor.GetPositionFromPoint(user);

            // GetPositionFromPoint gives null when the pointer is not over text; otherwise the
            // caret follows the pointer, which is where OnDragDrop will insert.
            if(pos != null)
            {
                TextEditor.Document.CaretPosition = pos;
                TextEditor.Refresh();
                TextEditor.ScrollToCaret();
            }
        }

        private void OnDragEnter(object sender, DragEventArgs e)
        {
            if(!e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                return;
            }

            // Turning off the built-in drop leaves file drops entirely to OnDragDrop, and the Copy
            // effect tells the drag source that the drop is accepted.
            TextEditor.Options.Behavior.Drop = DocumentCapability.Disabled;
            e.Effect                         = DragDropEffects.Copy;
        }

        protected override void OnDispose()
        {
            if(TextEditor != null)
            {
                // Removing with a new delegate instance works because delegates compare equal when
                // they have the same target and method.
                TextEditor.HyperlinkClick     -= new HyperlinkClickEventHandler(OnHyperlinkClick);
                TextEditor.MouseUp            -= OnMouseUp;
                TextEditor.MouseClick         -= new MouseEventHandler(OnMouseClick);
                TextEditor.KeyDown            -= OnKeyDown;
                TextEditor.KeyPress           -= new KeyPressEventHandler(OnKeyPress);
                TextEditor.KeyUp              -= new KeyEventHandler(OnKeyUp);

                TextEditor.BeforeExport       -= OnBeforeExport;
                TextEditor.DocumentLoaded     -= OnTextEditorDocumentLoaded;
                TextEditor.SelectionChanged   -= OnSelectionChanged;

                TextEditor.DragEnter          -= OnDragEnter;
                TextEditor.DragOver           -= OnDragOver;
                TextEditor.DragDrop           -= OnDragDrop;

                // The editor is disposed only after all its handlers are removed.
                TextEditor.Dispose();
                m_TextEditor                  = null;
            }

            if(m_SpellCheckerWrapper != null)
            {
                m_SpellCheckerWrapper.Dispose();
                m_SpellCheckerWrapper         = null;
            }

            if (m_ContextMenuManager != null)
            {
                m_ContextMenuManager.Dispose();
                m_ContextMenuManager = null;
            }

            // The temp folder, including the images written under it, is deleted after the editor
            // that may refer to those files has been disposed.
            ClearTempPath(true);

            if(intellisenseService != null)
            {
                intellisenseService.Dispose();
            }

            // The base cleanup runs last, after everything this class owns has been released.
            base.OnDispose();
        }

        protected virtual void OnTextEditorDocumentLoaded(object sender, EventArgs e)
        {
            // The default style is always reset as the document default after a load, but it is
            // applied over the whole range only when the loaded text is empty, so loaded content
            // keeps its own formatting.
            SetDefaultStyle();
            if(m_TextEditor.Text == "")
            {
                ApplyDefaultStyle();
            }
        }

        /// <summary>
        /// Empty hook that subclasses can override to adjust export options before the editor
        /// exports.
        /// </summary>
        protected virtual void OnBeforeExport(object sender, BeforeExportEventArgs e)
        {}

        protected void OnHyperlinkClick(object sender, HyperlinkClickEventArgs e)
        {
            // Marked handled in every case, so the editor never follows the link itself;
            // navigation only happens when Control is held during the click.
            e.Handled                     = true;
            if(e.Control)
            {
                Container.BusinessItem.ExecuteAsInteractive<IInteractive>(delegate(IInteractive i)
                {
                    // A link with an anchor and no URI is an in-document jump: the first bookmark
                    // whose name matches, ignoring case, is selected and scrolled into view.
                    if(!String.IsNullOrEmpty(e.Hyperlink.Anchor) && String.IsNullOrEmpty(e.Hyperlink.NavigateUri))
                    {
                        foreach(Bookmark bookmark in m_TextEditor.Document.Bookmarks)
                        {
                            if(bookmark.Name.Equals(e.Hyperlink.Anchor, StringComparison.InvariantCultureIgnoreCase))
                            {
                                m_TextEditor.Document.Bookmarks.Select(bookmark);
                                m_TextEditor.ScrollToCaret();
                                break;
                            }
                        }
                    }
                    else if(e.Hyperlink.NavigateUri.IndexOf("primeref://") >= 0)
                    {
                        Utils.OpenPortalLink(e.Hyperlink.NavigateUri);
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(e.Hyperlink.Anchor))
                        {
                            // The anchor is appended after a "#", so a URI "page" with the anchor
                            // "top" opens "page#top".
                            Utils.OpenExternLink(e.Hyperlink.NavigateUri + "#" + e.Hyperlink.Anchor);
                        }
                        else
                        {
                            Utils.OpenExternLink(e.Hyperlink.NavigateUri);
                        }
                    }
                }, this);
            }
        }

        protected override void OnMouseUp(Object sender, MouseEventArgs e)
        {
            if(e.Button == MouseButtons.Right)
            {
                // The menu is rebuilt on each right-click before it is shown, so items such as the
                // spell-check language entry match the current state; the click point is converted
                // to screen coordinates.
                ConfigureContextMenu();
                m_ContextMenuManager.ShowContextMenu(TextEditor.PointToScreen(e.Location));
            }
        }

        protected override void OnKeyDown(object sender, KeyEventArgs e)
        {
            // Shortcuts run only while the control is editable; KeyData includes the modifiers, so
            // Ctrl+B and a plain B are separate entries.
            if(!ReadOnly)
            {
                if(m_Shortcuts.ContainsKey(e.KeyData))
                {
                    string commandKey              = m_Shortcuts[e.KeyData];
                    TextEditorCommand command      = m_CommandManager.GetCommand(commandKey);

                    // A shortcut that maps to a key with no registered command is ignored.
                    if(command != null)
                    {
                        command.Command.Execute();
                    }
                }
            }
        }

        protected override void OnReadOnlyChanged()
        {
            base.OnReadOnlyChanged();

            // Both branches do the same two steps inside one update, switching read-only mode and
            // the background color between the disabled and enabled skin colors.
            if(ReadOnly)
            {
                TextEditor.BeginUpdate();
                try
                {
                    TextEditor.ReadOnly = true;
                    TextEditor.ActiveView.BackColor = Skin.ControlSkin[OblaTec.BW2Browser.Skin.ControlState.Disabled, Container.Backcolor];
                }
                finally
                {
                    TextEditor.EndUpdate();
                }
            }
            else
            {
                TextEditor.BeginUpdate();
                try
                {
                    TextEditor.ReadOnly = false;
                    TextEditor.ActiveView.BackColor = Skin.ControlSkin[OblaTec.BW2Browser.Skin.ControlState.Enabled, Container.Backcolor];
                }
                finally
                {
                    TextEditor.EndUpdate();
                }
            }
        }

        protected override void CheckState()
        {
            if(TextEditor != null)
            {
                // A disabled control always makes the editor read-only, whatever ReadOnly says; an
                // enabled one mirrors ReadOnly.
                if(IsEnabled())
                {
                    if(ReadOnly)
                    {
                        TextEditor.ReadOnly = true;
                    }
                    else if(!ReadOnly)
                    {
                        TextEditor.ReadOnly = false;
                    }
                }
                else
                {
                    TextEditor.ReadOnly = true;
                }

                // The back color is recomputed after the read-only state is set.
                CurrentBackColor = GetBackColor();
            }
        }

        protected override void InitSpellChecker()
        {
            // Creates the spell-checker wrapper and the word helper together;
            // GetWordByCurrentPosition relies on m_WordHelper existing.
            m_SpellCheckerWrapper = new SpellCheckerWrapper(this, Container.ControlDataProvider.Portal, m_Localization);
            m_WordHelper          = new RtfWordHelper(this);
        }

        public override void EnableSpellChecker()
        {
            // The spell checker is created on first enable, and later calls reuse it;
            // DisableSpellChecker detaches it but keeps the wrapper.
            if(m_SpellCheckerWrapper == null)
            {
                InitSpellChecker();
            }

            TextEditor.SpellChecker = m_SpellCheckerWrapper.GetSpellChecker();
            // Refresh repaints the editor so the change shows at once.
            TextEditor.Refresh();
        }

        public override void DisableSpellChecker()
        {
            TextEditor.SpellChecker = null;
            TextEditor.Refresh();
        }

        protected virtual void InitCommands()
        {
            // Must run after InitRichEdit, because the manager receives the editor instance.
            m_CommandManager = new TextEditorCommandManager(this, TextEditor, Container.BusinessItem);
        }

        protected virtual void ConfigureCommands()
        {
            if(m_CommandManager != null)
            {
                // Removes every registered command; AddCommand then registers new ones.
                m_CommandManager.ClearCommands();
            }
        }

        public void AddCommand(TextEditorCommand command)
        {
            // Adding or removing does nothing when there is no command manager, for example before
            // InitCommands or after a failed initialization.
            if(m_CommandManager != null)
            {
                m_CommandManager.AddCommand(command);
            }
        }

        public void RemoveCommand(String commandKey)
        {
            if(m_CommandManager != null)
            {
                m_CommandManager.RemoveCommand(commandKey);
            }
        }

        protected override void InitShortcuts()
        {
            base.InitShortcuts();

            // After the base shortcuts are set, these key combinations are removed from the editor
            // so they no longer run its built-in commands; Next and Prior are the Page Down and
            // Page Up keys.
            TextEditor.RemoveShortcutKey(Keys.Alt, Keys.I);
            TextEditor.RemoveShortcutKey(Keys.Control | Keys.Alt, Keys.I);
            TextEditor.RemoveShortcutKey(Keys.Control | Keys.Alt, Keys.V);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.D8);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.N);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.O);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.S);
            TextEditor.RemoveShortcutKey(Keys.None, Keys.F12);
            TextEditor.RemoveShortcutKey(Keys.None, Keys.F9);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Left);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Right);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.D);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.H);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.F9);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.Next);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.Prior);
        }

        public MenuItem AddContextMenuItemCommand(String commandKey, MenuItem.OnClickEventHandler onClick)
        {
            // These helpers look the command up by key and hand it, with the click handler, to the
            // context menu manager; both the command manager and the menu manager must exist.
            return m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand(commandKey), onClick);
        }

        public MenuItem AddContextMenuItemCommandButton(String commandKey, MenuItem.OnClickEventHandler onClick)
        {
            return m_ContextMenuManager.AddCommandButton(m_CommandManager.GetCommand(commandKey), onClick);
        }

        public MenuItem AddContextMenuItemToItemCommand(MenuItem menuItem, String commandKey, MenuItem.OnClickEventHandler onClick)
        {
            return m_ContextMenuManager.AddCommandToMenuItem(menuItem, m_CommandManager.GetCommand(commandKey), onClick);
        }

        protected override void ConfigureSpellCheckerLanguageMenu()
        {
            // The spell-check entry always follows a separator; it lists the available
            // dictionaries only when a spell checker is attached and the wrapper exists, and
            // otherwise it is added disabled, so the menu layout does not change.
            m_ContextMenuManager.AddSeparator();
            if(TextEditor.SpellChecker != null && m_SpellCheckerWrapper != null)
            {
                MenuItem spellCheckMenu = m_ContextMenuManager.AddMenuItem("spellcheck", m_Localization["spellcheck"], "", "spellcheck");

                m_SpellCheckerWrapper.FillAvailableDictionaries(spellCheckMenu);
            }
            else
            {
                MenuItem spellCheckMenu = m_ContextMenuManager.AddMenuItem("spellcheck", m_Localization["spellcheck"], "", "spellcheck");
                spellCheckMenu.Enabled  = false;
            }
        }

        protected override void OnContextMenuItemClick(MenuItem sender, MouseButtons Button)
        {
            // A menu item's Key is used as the command key, so items must be created with the key
            // of the command they run.
            TextEditorCommand command = m_CommandManager.GetCommand(sender.Key);
            if (command != null)
            {
                command.Command.Execute();
            }
        }

        public void LoadHtmlDocument(string content, string sourceUri = null)
        {
            // Null content loads nothing and leaves the document unchanged.
            bool prime                    = false;
            if(content != null)
            {
                // Content in that format is converted to RTF first, so it is handled by the RTF
                // check below; the flag makes the default style get applied after loading.
                if(FormattedTextConverter.IsBW2Html(content))
                {
                    prime                 = true;
                    content               = FormattedTextConverter.ConvertBW2HtmlToRtf(content);
                }

                if(FormattedTextConverter.IsRtf(content))
                {
                    LoadRtfDocument(content);
                }
                else
                {
                    // Other HTML has its scripts stripped and is passed through the conversion
                    // service before it is loaded.
                    string converted = FormattedTextConverter.DeleteJavaScript(content);
                    converted = m_VNextHtmlToPrimeHtmlConvertService.Convert(converted);

                    // The converted HTML is written to a memory stream as UTF-8 and rewound to the
                    // start; the using block disposes the writer and stream once the load has
                    // returned.
                    using(StreamWriter sw = new StreamWriter(new MemoryStream(), System.Text.Encoding.UTF8))
                    {
                        sw.Write(converted);
                        sw.Flush();
                        sw.BaseStream.Seek(0, SeekOrigin.Begin);

                        if(!string.IsNullOrEmpty(sourceUri))
                        {
                            // The handler sets SourceUri on the import options, which is then
                            // available to the import; it is removed right after the load, so
                            // later loads do not reuse this URI.
                            BeforeImportEventHandler handler = (object s, BeforeImportEventArgs e) =>
                            {
                                e.Options.SourceUri = sourceUri;
                            };

                            TextEditor.BeforeImport += handler;
                            TextEditor.LoadDocument(sw.BaseStream, DocumentFormat.Html, sourceUri);
                            TextEditor.BeforeImport -= handler;
                        }
                        else 
                        { 
                            TextEditor.LoadDocument(sw.BaseStream, DocumentFormat.Html);
                        }
                    }
                }
            }

            if(prime)
            {
                // Runs after the load, so the default style overwrites the formatting across the
                // whole converted document.
                ApplyDefaultStyle();
            }
        }

        public virtual void LoadTextDocument(string content)
        {
            // Plain text replaces the entire content; null leaves the document unchanged.
            if(content != null)
            {
                m_TextEditor.Text                = content;
            }
        }

        public void LoadRtfDocument(string content)
        {
            if(content != null)
            {
                TextEditor.RtfText               = content;
            }
        }

        public void InsertPicture(String filename)
        {
            // A missing file is skipped silently; the insertion and scaling happen in one document
            // update, with the same DPI scaling as in OnDragDrop.
            if(File.Exists(filename))
            {
                TextEditor.Document.BeginUpdate();
                try
                {
                    DocumentImage img        = TextEditor.Document.Images.Insert(TextEditor.Document.CaretPosition, DocumentImageSource.FromUri(filename, TextEditor));
                    img.ScaleX               = (float)img.Image.HorizontalResolution / TextEditor.DpiX;
                    img.ScaleY               = (float)img.Image.VerticalResolution / TextEditor.DpiY;
                }
                finally
                {
                    TextEditor.Document.EndUpdate();
                }
            }
        }

        public void InsertPicture(Image image)
        {
            // A null image is ignored; otherwise it is inserted at the caret and scaled like a
            // file image.
            if(image != null)
            {
                TextEditor.Document.BeginUpdate();
                try
                {
                    DocumentImage img        = TextEditor.Document.Images.Insert(TextEditor.Document.CaretPosition, image);
                    img.ScaleX               = (float)img.Image.HorizontalResolution / TextEditor.DpiX;
                    img.ScaleY               = (float)img.Image.VerticalResolution / TextEditor.DpiY;
                }
                finally
                {
                    TextEditor.Document.EndUpdate();
                }
            }
        }

        public bool Find(String text)
        {
            // With no search flags, matching is neither case-sensitive nor whole-word; the result
            // is true if there is at least one match anywhere.
            if(TextEditor.Document.FindAll(text, SearchOptions.None).Length > 0)
            {
                return true;
            }

            return false;
        }

        public void ReplaceText(String textToReplace, String replaceWith, int replaceCount = 0)
        {
            // An empty search string returns at once; otherwise every occurrence in the document
            // is replaced within one update.
            if(String.IsNullOrEmpty(textToReplace))
            {
                return;
            }

            TextEditor.Document.BeginUpdate();
            try
            {
                TextEditor.Document.ReplaceAll(textToReplace, replaceWith, SearchOptions.None);
            }
            finally
            {
                TextEditor.Document.EndUpdate();
            }
        }

        public override void ReplaceText(int start, int length, String textToReplace)
        {
            // An empty replacement returns without touching the range, so this overload cannot
            // delete text; the suggestion path in IIntellisenseTextControl deletes the range
            // itself.
            if(String.IsNullOrEmpty(textToReplace))
            {
                return;
            }

            TextEditor.Document.BeginUpdate();
            try
            {
                TextEditor.Document.Replace(TextEditor.Document.CreateRange(start, length), textToReplace);
            }
            finally
            {
                TextEditor.Document.EndUpdate();
            }
        }

        public override void InsertText(String text)
        {
            InsertText(TextEditor.Document.CaretPosition, text);
        }

        public void InsertText(DocumentPosition pos, String text)
        {
            // Null or empty text is ignored; the first format check converts that markup to RTF,
            // RTF is inserted with its formatting, and anything else is inserted as plain text.
            if(!String.IsNullOrEmpty(text))
            {
                TextEditor.Document.BeginUpdate();
                try
                {
                    if(FormattedTextConverter.IsBW2Html(text))
                    {
                        text      = FormattedTextConverter.ConvertBW2HtmlToRtf(text);
                        TextEditor.Document.InsertRtfText(pos, text);
                    }
                    else if(FormattedTextConverter.IsRtf(text))
                    {
                        TextEditor.Document.InsertRtfText(pos, text);
                    }
                    else
                    {
                        TextEditor.Document.InsertText(pos, text);
                    }
                }
                finally
                {
                    TextEditor.Document.EndUpdate();
                }
            }
        }

        public void InsertHyperlink(HyperlinkType  linkType, String hyperlink, String text, String tooltip, String subject = "", bool openInNewWindow = false)
        {
            // The start offset is read before the selection is replaced, so the link begins where
            // the selection began.
            int start                         = TextEditor.Document.Selection.Start.ToInt();
            DocumentPosition pos              = TextEditor.Document.Selection.Start;

            int length                        = 0;
            // If the selection contains an image, the link covers the selection unchanged;
            // otherwise the selection is replaced by the text and the link spans that text, for
            // example text "Docs" at offset 10 gives a link over offsets 10 to 14.
            if(TextEditor.Document.Images.Get(TextEditor.Document.Selection).Count > 0)
            {
                length                        = TextEditor.Document.Selection.Length;
            }
            else
            {
                TextEditor.Document.BeginUpdate();
                TextEditor.Document.Replace(TextEditor.Document.Selection, text);
                TextEditor.Document.EndUpdate();
                length                        = text.Length;
            }

            // Creates the link over the computed range, then fills in the type, target, tooltip,
            // subject and new-window setting through Utils.FillHyperlink.
            Utils.FillHyperlink(m_TextEditor.Document.Hyperlinks.Create(m_TextEditor.Document.CreatePosition(start), length),  linkType, hyperlink, tooltip, subject, openInNewWindow);
        }

        public void AddAnchor(String anchorName)
        {
            // The bookmark covers the current selection, or only the caret position when nothing
            // is selected.
            TextEditor.Document.Bookmarks.Create(TextEditor.Document.Selection, anchorName);
        }

        public void DeleteAnchor(String anchorName)
        {
            // Only the first bookmark whose name matches, ignoring case, is removed; breaking
            // right away also avoids going on enumerating a collection that has just changed.
            foreach(Bookmark bookmark in m_TextEditor.Document.Bookmarks)
            {
                if(bookmark.Name.Equals(anchorName, StringComparison.InvariantCultureIgnoreCase))
                {
                    m_TextEditor.Document.Bookmarks.Remove(bookmark);
                    break;
                }
            }
        }
        
        public override void ClearEditor()
        {
            TextEditor.Document.BeginUpdate();
            try
            {
                // Deletes the whole document range in one update.
                TextEditor.Document.Delete(TextEditor.Document.Range);
            }
            finally
            {
                TextEditor.Document.EndUpdate();
            }
        }

        public override void SelectText(int start, int length)
        {
            TextEditor.Document.BeginUpdate();
            try
            {
                // A negative length is clamped to zero, so SelectText(5, -2) just places the caret
                // at offset 5.
                TextEditor.Document.Selection = TextEditor.Document.CreateRange(start, length >= 0 ? length : 0);
            }
            finally
            {
                TextEditor.Document.EndUpdate();
            }
        }

        public override void ClearSelection()
        {
            TextEditor.Document.BeginUpdate();
            try
            {
                // Collapses the selection to an empty range at the start of the document.
                TextEditor.Document.Selection                 = TextEditor.Document.CreateRange(0, 0);
            }
            finally
            {
                TextEditor.Document.EndUpdate();
            }
        }

        public void ScrollToAnchor(string anchorName)
        {
            if(TextEditor != null)
            {
                foreach(Bookmark bookmark in TextEditor.Document.Bookmarks)
                {
                    if(bookmark.Name.Equals(anchorName, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // Uses the first bookmark that matches, ignoring case; the caret goes to
                        // the start of the paragraph after the one holding the bookmark's end if
                        // there is one, otherwise to the bookmark's end; for example, a bookmark
                        // ending in paragraph 3 of 10 puts the caret at the start of paragraph 4.
                        DocumentPosition pos = bookmark.Range.End;
                        Paragraph para       = TextEditor.Document.Paragraphs.Get(pos);

                        if(para.Index + 1 < TextEditor.Document.Paragraphs.Count)
                        {
                            pos              = TextEditor.Document.Paragraphs[para.Index + 1].Range.Start;
                        }

                        if(pos != null)
                        {
                            TextEditor.Document.CaretPosition = pos;
                            TextEditor.Refresh();
                            TextEditor.ScrollToCaret();
                        }

                        break;
                    }
                }
            }
        }

        protected override TextEditorWord GetWordByCurrentPosition()
        {
            // Passes the caret's character offset to the word helper, which exists only after
            // InitSpellChecker has run.
            return m_WordHelper.GetWordByPosition(TextEditor.Document.CaretPosition.ToInt());
        }

        public override void SetStyle(String name)
        {
            // Unknown names and a null style table are ignored; the values set here are document
            // defaults, which apply to text with no explicit formatting, not an overwrite of
            // existing text.
            if(m_Styles != null && m_Styles.ContainsKey(name))
            {
                TextStyle style                       = m_Styles[name];
                TextEditor.Document.DefaultCharacterProperties.FontName   = style.FontName ;
                TextEditor.Document.DefaultCharacterProperties.FontSize   = style.FontSize ;
                TextEditor.Document.DefaultCharacterProperties.Bold       = style.Bold       ;
                TextEditor.Document.DefaultCharacterProperties.Italic     = style.Italic     ;
                // Underline is only ever set to Single here; a style without underline leaves the
                // current default unchanged.
                if(style.Underline)
                {
                    TextEditor.Document.DefaultCharacterProperties.Underline  = UnderlineType.Single ;
                }

                TextEditor.Document.DefaultCharacterProperties.ForeColor  = style.Color      ;
                TextEditor.Document.DefaultCharacterProperties.BackColor  = style.BackColor  ;
                // TextAlign is cast straight to ParagraphAlignment, so its numeric values must
                // match that enum; a missing TextIndent becomes 0.
                TextEditor.Document.DefaultParagraphProperties.Alignment  = (ParagraphAlignment)style.TextAlign ;
                TextEditor.Document.DefaultParagraphProperties.LeftIndent = style.TextIndent ?? 0;
            }
        }

        public override TextStyle GetStyleValue(string element)
        {
            // Returns null for a name that is not in the style table.
            if(m_Styles.ContainsKey(element))
            {
                return m_Styles[element];
            }
            return null;
        }

        public override void SetDefaultStyle()
        {
            SetStyle(m_DefaultStyleName);
        }

        public override void ApplyStyle(String name)
        {
            if(m_Styles != null && m_Styles.ContainsKey(name))
            {
                TextStyle style                       = m_Styles[name];
              
                // Unlike SetStyle, this overwrites the character and paragraph formatting of the
                // whole document range; each BeginUpdate call is closed by its EndUpdate call,
                // which applies the changes.
                CharacterProperties cp                = TextEditor.Document.BeginUpdateCharacters(TextEditor.Document.Range);
                cp.FontName                           = style.FontName ;
                cp.FontSize                           = style.FontSize ;
                cp.Bold                               = style.Bold     ;
                cp.Italic                             = style.Italic   ;
                if(style.Underline)
                {
                    cp.Underline                      = UnderlineType.Single ;
                }

                cp.ForeColor                          = style.Color     ;
                cp.BackColor                          = style.BackColor ;
                TextEditor.Document.EndUpdateCharacters(cp);

                ParagraphProperties pp                = TextEditor.Document.BeginUpdateParagraphs(TextEditor.Document.Range);
                pp.Alignment                          =(ParagraphAlignment)style.TextAlign;
                pp.LeftIndent                         = style.TextIndent ?? 0;
                TextEditor.Document.EndUpdateParagraphs(pp);
            }
        }

        public override void ApplyDefaultStyle()
        {
            ApplyStyle(m_DefaultStyleName);
        }

        protected override void ApplyStyleForDefaultText()
        {
            // Makes all current content italic and gray across the whole document range.
            CharacterProperties cp = TextEditor.Document.BeginUpdateCharacters(TextEditor.Document.Range);
            cp.Italic              = true;
            cp.ForeColor           = Color.Gray;
            TextEditor.Document.EndUpdateCharacters(cp);
        }

        protected override void OnAppear(bool firsttime)
        {
            base.OnAppear(firsttime);
            // Only on first appearance, the container is asked through a control event whether
            // suggestions are supported; a handler that sets a non-empty StartToken turns the
            // service on with that token.
            if(firsttime)
            {
                ActivateIntellisenseEventArg eventargs = new ActivateIntellisenseEventArg
                { ControlName = Name };

                Container.RaiseControlEvent(this, eventargs);

                if(eventargs.IsIntellisenseSupported)
                {
                    intellisenseService                = new IntellisenseService(this, eventargs.StartToken);
                }
            }
        }

        protected override void OnKeyUp(object sender, KeyEventArgs e)
        {
            // Base handling runs first, then the key goes to the suggestion service if one exists.
            base.OnKeyUp(sender, e);

            if(intellisenseService != null)
            {
                intellisenseService.OnKeyUp(e);
            }
        }

        protected override void OnLeave(ref bool cancel)
        {
            base.OnLeave(ref cancel);
            // The pending suggestion session is aborted only when leaving the control was not
            // cancelled.
            if(!cancel && intellisenseService != null)
            {
                intellisenseService.Abort();
            }
        }

        Form IIntellisenseTextControl.GetForm()
        {
            return m_TextEditor.FindForm();
        }

        int IIntellisenseTextControl.GetCaretPosition()
        {
            return m_TextEditor.Document.CaretPosition.ToInt();
        }

        void IIntellisenseTextControl.ReplaceText(int startPosition, int length, string text)
        {
            // Goes through the public overload, so empty text changes nothing, and focus then
            // returns to the editor.
            ReplaceText(startPosition, length, text);
            m_TextEditor.Focus();
        }

        void IIntellisenseTextControl.ReplaceText(int startPosition, int length, IntellisenseSuggestion item)
        {
            // The typed range is deleted directly, then a URL hyperlink built from the
            // suggestion's id, Boid and display text is inserted at the selection start, and a
            // space is added at the caret.
            TextEditor.Document.Delete(TextEditor.Document.CreateRange(startPosition, length));
            BusinessItemLink link = new BusinessItemLink(item.Id, item.Boid, item.DisplayText);
            InsertHyperlink(HyperlinkType.URL, link.Url, link.Text, null);
            TextEditor.Document.InsertText(TextEditor.Document.CaretPosition, " ");
            m_TextEditor.Focus();
        }

        string IIntellisenseTextControl.GetText(int startPosition, int length)
        {
            // A negative start returns an empty string instead of building a range.
            if(startPosition < 0)
            {
                return string.Empty;
            }
            return m_TextEditor.Document.GetText(TextEditor.Document.CreateRange(startPosition, length));
        }

        void IIntellisenseTextControl.RaiseIntellisenseEvent(OblaTec.BW2Browser.Forms.ControlEventArg arg)
        {
            Container.RaiseControlEvent(this, arg);
        }

        System.Drawing.Point IIntellisenseTextControl.GetDisplayPosition()
        {
            // X comes from the right edge of the selection start's bounds, Y from the bottom of
            // the caret's bounds.
            System.Drawing.Point p
                = new System.Drawing.Point(m_TextEditor.GetBoundsFromPosition(m_TextEditor.Document.Selection.Start).Right
                    , m_TextEditor.GetBoundsFromPosition(m_TextEditor.Document.CaretPosition).Bottom);

            // The point is converted from document units to pixels, shifted 5 left and 5 down,
            // then converted to screen coordinates; for example, (200, 40) becomes (195, 45) in
            // client pixels before the screen conversion.
            p       = DevExpress.Office.Utils.Units.DocumentsToPixels(p, TextEditor.DpiX, TextEditor.DpiY);

            p.X    -= 5;
            p.Y    += 5;

            p       = m_TextEditor.PointToScreen(p);

            return p;
        }

        /// <summary>
        /// Raised by OnAppear; the handler fills StartToken, and a non-empty token is what makes
        /// IsIntellisenseSupported true.
        /// </summary>
        public class ActivateIntellisenseEventArg : ControlEventArg
        {
            public ActivateIntellisenseEventArg() : base("ActivateIntellisenseEventArg", null) {}

            public string ControlName { get; set; }
            public string StartToken { get; set; }

            public bool IsIntellisenseSupported
            {
                get{ return !string.IsNullOrEmpty(StartToken); }
            }
        }

        /// <summary>
        /// Holds the user's input for a suggestion request, along with settable Suggestions and
        /// CanCache properties that the handler of the event can fill in.
        /// </summary>
        public class GetIntellisenseSuggestionsEventArg : ControlEventArg
        {
            public GetIntellisenseSuggestionsEventArg() : base("GetIntellisenseSuggestionsEventArg", null) {}

            public string UserInput { get; set; }
            public bool CanCache { get; set; }
            public IEnumerable<IntellisenseSuggestion> Suggestions { get; set; }
        }
    }
}
