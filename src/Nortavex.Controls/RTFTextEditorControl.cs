/*
 * Provides a rich-text editor control that loads a business property's string value in plain, RTF
 * or HTML form and writes the edited text back to it. TextFormat is the central switch: commands,
 * keyboard shortcuts, context-menu entries and the load and save paths all branch on it, and
 * changing it re-runs command and shortcut setup and reloads the content. LoadContent falls back
 * to a default text when the loaded document is empty, and marks it so that the first mouse click
 * turns it into real content. UpdateProperty writes the document back when the control is left,
 * and sets m_InSetProperty during the write so that OnPropertyChanged does not reload the editor
 * from its own change. Layout settings are written and read as a fixed sequence of binary fields
 * after the base layout.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Export;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Forms;
using Nortavex.Controls.TextEditor;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Controls
{
    [DesignerCategory(category: "TextControls")]
    public class RTFTextEditorControl: TextEditorControl, IPropertyControl, ICaptionControl
    {
        /// <summary>
        /// Text form used for loading and saving. The numeric values (Plain 0, Rtf 1, Html 2) are
        /// stored as a byte in the layout stream and in the TextFormat edit property, so reordering
        /// members changes how saved layouts are read.
        /// </summary>
        public enum FormatType
        {
            Plain,
            Rtf,
            Html
        }

        /// <summary>
        /// Starts as Plain; the constructor does not change it, so a new control loads and saves
        /// plain text until a layout or edit property sets another format.
        /// </summary>
        private FormatType m_TextFormat = FormatType.Plain;
        /// <summary>
        /// Read-only flag set from the edit properties or the layout stream. It is kept apart from
        /// base.ReadOnly, and the ReadOnly getter combines the two.
        /// </summary>
        protected bool m_ReadOnly = false;
        /// <summary>
        /// True only while UpdateProperty is writing the editor content into the business property.
        /// OnPropertyChanged checks it so that the control's own write does not reload the
        /// document.
        /// </summary>
        private bool m_InSetProperty = false;

        /// <summary>
        /// Reports read-only when either this control's own flag or the base flag is set. The
        /// setter only changes the base flag, so setting false leaves m_ReadOnly as it is, and the
        /// control stays read-only if that flag is true.
        /// </summary>
        public override bool ReadOnly
        {
            get => m_ReadOnly || base.ReadOnly;
            set => base.ReadOnly = value;
        }

        public FormatType TextFormat
        {
            get => m_TextFormat;
            // Assigning the current value again does nothing. A real change rebuilds the
            // format-specific commands and shortcuts, then reloads the property content only while
            // the editor is visible, so a hidden control keeps its old document until it next
            // loads.
            set
            {
                FormatType oldValue = m_TextFormat;
                m_TextFormat = value;
                if (oldValue != m_TextFormat)
                {
                    ConfigureCommands();
                    ConfigureShortcuts();

                    if (TextEditor.Visible)
                    {
                        tsTextEditors.TraceEvent(eventType: TraceEventType.Verbose, id: 0, format: "Reloading text editor content has been triggered by format change from [{0}] to [{1}]", oldValue, m_TextFormat);
                        LoadContent();
                    }
                }
            }
        }

        /// <summary>
        /// Sets the edit item identifier and turns spell checking and hyperlink detection on by
        /// default. Both flags can be overridden later by a layout stream or the edit properties.
        /// </summary>
        public RTFTextEditorControl(ControlContainer c) : base(c)
        {
            EditItemGUID = "ee303b8c-44cc-48a3-9267-dfdc5ed041c0";
            SpellCheckerActive = true;

            HyperlinksActive = true;
        }

        /// <summary>
        /// Adds the "print" caption key on top of the base localization. CommonCommands passes the
        /// same key to GetTranslation.
        /// </summary>
        protected override void InitLocalization()
        {
            base.InitLocalization();

            AddLocalization("print", "Print");
        }

        /// <summary>
        /// Runs only on the first click after LoadDefaultContent filled the editor with fallback
        /// text. It replaces the placeholder look with the default style and clears the undo
        /// history so that step cannot be undone. It then sets Modified so the text will be saved
        /// by UpdateProperty. Later clicks do nothing here, and the base handler is not called.
        /// </summary>
        protected override void OnMouseClick(object sender, MouseEventArgs e)
        {
            if (m_IsDefaultContentSet)
            {
                ApplyDefaultStyle();
                m_IsDefaultContentSet = false;
                TextEditor.ClearUndo();
                Modified = true;
            }
        }

        /// <summary>
        /// Tracks whether the RTF keyboard shortcuts are currently assigned. It starts as true, so
        /// the first Plain configuration removes the editor's shortcuts, while the first Rtf or
        /// Html configuration assigns nothing and relies on the editor's existing bindings.
        /// </summary>
        private bool m_RtfShortcutsEnabled = true;

        /// <summary>
        /// For RTF export only, this tells the exporter not to add a metafile copy of each embedded
        /// object next to the object itself. Other export formats keep the options set by the base
        /// handler.
        /// </summary>
        protected override void OnBeforeExport(object sender, BeforeExportEventArgs e)
        {
            base.OnBeforeExport(sender, e);

            if (e.Options is RtfDocumentExporterOptions opt)
            {
                opt.Compatibility.DuplicateObjectAsMetafile = false;
            }
        }

        /// <summary>
        /// Reloads the document when the bound property changes from outside. The m_InSetProperty
        /// check skips the reload when the change came from UpdateProperty, which would otherwise
        /// reload the text just written. A hidden editor is not reloaded.
        /// </summary>
        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);

            if (!m_InSetProperty && TextEditor.Visible)
            {
                tsTextEditors.TraceEvent(eventType: TraceEventType.Verbose, id: 0, format: "Reloading text editor content has been triggered by OnProperyChange event");

                LoadContent();
            }
        }

        /// <summary>
        /// Routes a fallback-default notice through the same reload path as a property change. The
        /// current value is passed as the old value because only the reload matters here.
        /// </summary>
        protected override void OnFallbackDefaultValue(BusinessProperty sender)
        {
            OnPropertyChanged(sender: sender, OldValue: sender.Value);
        }

        /// <summary>
        /// Registers the base commands and then this control's format-dependent ones. The
        /// TextFormat setter calls ConfigureCommands again whenever the format changes later.
        /// </summary>
        protected override void InitCommands()
        {
            base.InitCommands();
            ConfigureCommands();
        }

        /// <summary>
        /// Registers the format-specific commands first and the common commands last. Plain adds
        /// nothing, and Html uses the RTF set. The context-menu builders look these commands up by
        /// name, so a name used there must have been registered here.
        /// </summary>
        protected override void ConfigureCommands()
        {
            base.ConfigureCommands();
            switch (TextFormat)
            {
                case FormatType.Plain:
                    PlainTextCommands();
                    break;
                case FormatType.Rtf:
                    RtfCommands();
                    break;
                case FormatType.Html:
                    HtmlCommands();
                    break;
                default:
                    //nichts
                    break;
            }

            CommonCommands();
        }

        /// <summary>
        /// Registers the commands that every format shares, each under the name used later by
        /// GetCommand. Only copy gets a shortcut (Ctrl+C). The text-block command is added as a
        /// ready-made object with F4. An exception stops the remaining registrations in this block
        /// and is only logged, so later lookups of the missing names may fail.
        /// </summary>
        private void CommonCommands()
        {
            try
            {
                _ = m_CommandManager.CreateCommand(command: new UndoCommand(control: TextEditor), "undo", caption: GetTranslation("undo"), "", pictureID: "undo", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new RedoCommand(control: TextEditor), "redo", caption: GetTranslation("redo"), "", pictureID: "redo", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorCutSelectionCommand(control: TextEditor), "cut", caption: GetTranslation("cut"), "", pictureID: "cut", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorCopySelectionCommand(control: TextEditor), "copy", caption: GetTranslation("copy"), "", pictureID: "copy", shortcutKey: Keys.Control, Keys.C);
                _ = m_CommandManager.CreateCommand(command: new TextEditorPasteSelectionCommand(control: TextEditor), "paste", caption: GetTranslation("paste"), "", pictureID: "paste", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorInsertImageCommand(control: TextEditor), "fromFile", caption: GetTranslation("fromFile"), "", pictureID: "picture", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorInsertImageFromDocMngCommand(control: TextEditor, this), "fromDocMng", caption: GetTranslation("fromDocMng"), "", pictureID: "picture", shortcutKey: Keys.None, Keys.None);
                m_CommandManager.AddCommand(command: new TextEditorInsertTextBlockCommand(this, "insertTextBlock", caption: GetTranslation("insertTextBlock"), "", pictureID: "autotext", shortcutKey: Keys.F4, Keys.None, -1));
                _ = m_CommandManager.CreateCommand(command: new PrintCommand(control: TextEditor), "print", caption: GetTranslation("print"), "", pictureID: "printall", shortcutKey: Keys.None, Keys.None);
            }
            catch (Exception ex)
            {
                tsTextEditors.Error1(ex, "Failed to initialize editor commands");
            }
        }

        /// <summary>
        /// HTML content is edited as RTF, so HTML gets the same formatting commands.
        /// </summary>
        private void HtmlCommands()
        {
            RtfCommands();
        }

        /// <summary>
        /// Registers the font, color, style, alignment, indent, list, hyperlink and anchor commands
        /// used by RtfContextMenu. The list, hyperlink and anchor commands also receive this
        /// control. As in CommonCommands, a failure skips every registration after the failing one
        /// and is only logged.
        /// </summary>
        private void RtfCommands()
        {
            try
            {
                _ = m_CommandManager.CreateCommand(command: new ShowFontFormCommand(control: TextEditor), "font", caption: GetTranslation("font"), "", pictureID: "font", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorChangeFontColorCommand(control: TextEditor), "fontColor", caption: GetTranslation("fontColor"), "", pictureID: "font_color", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorChangeFontBackColorCommand(control: TextEditor), "fontBackColor", caption: GetTranslation("fontBackColor"), "", pictureID: "back_color", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ToggleFontBoldCommand(control: TextEditor), "bold", caption: GetTranslation("bold"), "", pictureID: "font_bold", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ToggleFontItalicCommand(control: TextEditor), "italic", caption: GetTranslation("italic"), "", pictureID: "font_italic", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ToggleFontUnderlineCommand(control: TextEditor), "underline", caption: GetTranslation("underline"), "", pictureID: "font_underline", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ToggleParagraphAlignmentLeftCommand(control: TextEditor), "leftAlign", caption: GetTranslation("leftAlign"), "", pictureID: "left", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ToggleParagraphAlignmentCenterCommand(control: TextEditor), "centerAlign", caption: GetTranslation("centerAlign"), "", pictureID: "center", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ToggleParagraphAlignmentRightCommand(control: TextEditor), "rightAlign", caption: GetTranslation("rightAlign"), "", pictureID: "right", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ToggleParagraphAlignmentJustifyCommand(control: TextEditor), "justifyAlign", caption: GetTranslation("justifyAlign"), "", pictureID: "align_full", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new IncrementIndentCommand(control: TextEditor), "incIndent", caption: GetTranslation("incIndent"), "", pictureID: "paragraph_indent", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new DecrementIndentCommand(control: TextEditor), "decIndent", caption: GetTranslation("decIndent"), "", pictureID: "paragraph_outdent", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new ShowParagraphFormCommand(control: TextEditor), "paragraph", caption: GetTranslation("paragraph"), "", pictureID: "paragraph", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorBulletedNumberingListCommand(control: TextEditor, TextEditorBulletedNumberingListCommand.ListType.Bullet, this), "bullets", caption: GetTranslation("bullets"), "", pictureID: "bullets", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorBulletedNumberingListCommand(control: TextEditor, TextEditorBulletedNumberingListCommand.ListType.Number, this), "numbering", caption: GetTranslation("numbering"), "", pictureID: "paragraph_numbering", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorInsertHyperlinkCommand(control: TextEditor, this), "insertHyperlink", caption: GetTranslation("insertHyperlink"), "", pictureID: "GenHyperlinkAdd", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorDeleteHyperlinkCommand(control: TextEditor, this), "deleteHyperlink", caption: GetTranslation("deleteHyperlink"), "", pictureID: "GenHyperlinkRemove", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorEditHyperlinkCommand(control: TextEditor, this), "editHyperlink", caption: GetTranslation("editHyperlink"), "", pictureID: "GenHyperlinkEdit", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorAddAnchorCommand(control: TextEditor, this), "addAnchor", caption: GetTranslation("addAnchor"), "", pictureID: "GenAnchorAdd", shortcutKey: Keys.None, Keys.None);
                _ = m_CommandManager.CreateCommand(command: new TextEditorDeleteAnchorCommand(control: TextEditor, this), "deleteAnchor", caption: GetTranslation("deleteAnchor"), "", pictureID: "GenAnchorRemove", shortcutKey: Keys.None, Keys.None);
            }
            catch (Exception ex)
            {
                tsTextEditors.Error1(ex, "Failed to initialize editor commands");
            }
        }

        /// <summary>
        /// Plain text has no formatting commands, so the context menu and shortcut setup offer only
        /// the common ones.
        /// </summary>
        private void PlainTextCommands()
        {
            //nichts
        }

        /// <summary>
        /// Lets the base register its shortcuts, then adds or removes the RTF bindings for the
        /// current format.
        /// </summary>
        protected override void InitShortcuts()
        {
            base.InitShortcuts();
            ConfigureShortcuts();
        }

        /// <summary>
        /// Plain removes the RTF shortcuts; Rtf and Html assign them. Both helpers are guarded by
        /// m_RtfShortcutsEnabled, so calling this repeatedly for the same format changes nothing.
        /// </summary>
        protected override void ConfigureShortcuts()
        {
            base.ConfigureShortcuts();
            switch (TextFormat)
            {
                case FormatType.Plain:
                    DisableRtfShortcuts();
                    break;
                case FormatType.Rtf:
                    EnableRtfShortcuts();
                    break;
                case FormatType.Html:
                    EnableRtfShortcuts();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Assigns 28 key combinations to built-in rich-edit commands, only when they are currently
        /// marked as removed. This list must stay paired with DisableRtfShortcuts; a key added here
        /// but not removed there would stay active in plain-text mode.
        /// </summary>
        private void EnableRtfShortcuts()
        {
            if (!m_RtfShortcutsEnabled)
            {
                m_RtfShortcutsEnabled = true;
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control | Keys.Alt, shortcutKey: Keys.Subtract, command: RichEditCommandId.InsertEmDash);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Right, command: RichEditCommandId.IncrementParagraphOutlineLevel);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Oemcomma, command: RichEditCommandId.DecreaseFontSize);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.OemPeriod, command: RichEditCommandId.IncreaseFontSize);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Oemplus, command: RichEditCommandId.ToggleFontSuperscript);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Return, command: RichEditCommandId.InsertColumnBreak);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.D1, command: RichEditCommandId.SetSingleParagraphSpacing);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.D2, command: RichEditCommandId.SetDoubleParagraphSpacing);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.D5, command: RichEditCommandId.SetSesquialteralParagraphSpacing);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.Return, command: RichEditCommandId.InsertPageBreak);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.K, command: RichEditCommandId.ShowHyperlinkForm);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.OemCloseBrackets, command: RichEditCommandId.IncrementFontSize);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.OemOpenBrackets, command: RichEditCommandId.DecrementFontSize);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.Oemplus, command: RichEditCommandId.ToggleFontSuperscript);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.Space, command: RichEditCommandId.ClearFormatting);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.Subtract, command: RichEditCommandId.InsertEnDash);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift, shortcutKey: Keys.Return, command: RichEditCommandId.InsertLineBreak);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift, shortcutKey: Keys.Space, command: RichEditCommandId.InsertNonBreakingSpace);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Shift, shortcutKey: Keys.Tab, command: RichEditCommandId.ShiftTabKey);
                // Tab with no modifier is also bound, so switching to Plain removes the editor's
                // own Tab handling along with the formatting keys.
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.None, shortcutKey: Keys.Tab, command: RichEditCommandId.TabKey);

                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.D, command: RichEditCommandId.ShowFontForm);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.B, command: RichEditCommandId.ToggleFontBold);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.I, command: RichEditCommandId.ToggleFontItalic);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.U, command: RichEditCommandId.ToggleFontUnderline);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.L, command: RichEditCommandId.ToggleParagraphAlignmentLeft);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.E, command: RichEditCommandId.ToggleParagraphAlignmentCenter);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.R, command: RichEditCommandId.ToggleParagraphAlignmentRight);
                TextEditor.AssignShortcutKeyToCommand(shortcut: Keys.Control, shortcutKey: Keys.J, command: RichEditCommandId.ToggleParagraphAlignmentJustify);
            }
        }

        /// <summary>
        /// Removes exactly the 28 combinations that EnableRtfShortcuts assigns, so plain-text mode
        /// has no formatting keys. It does nothing if they are already marked as removed.
        /// </summary>
        private void DisableRtfShortcuts()
        {
            if (m_RtfShortcutsEnabled)
            {
                m_RtfShortcutsEnabled = false;
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control | Keys.Alt, shortcutKey: Keys.Subtract);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Right);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Oemcomma);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.OemPeriod);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Oemplus);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift | Keys.Control, shortcutKey: Keys.Return);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.D1);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.D2);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.D5);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.Return);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.K);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.OemCloseBrackets);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.OemOpenBrackets);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.Oemplus);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.Space);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.Subtract);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift, shortcutKey: Keys.Return);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift, shortcutKey: Keys.Space);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Shift, shortcutKey: Keys.Tab);
                TextEditor.RemoveShortcutKey(shortcut: Keys.None, shortcutKey: Keys.Tab);

                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.D);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.B);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.I);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.U);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.L);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.E);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.R);
                TextEditor.RemoveShortcutKey(shortcut: Keys.Control, shortcutKey: Keys.J);
            }
        }

        /// <summary>
        /// Builds the menu in a fixed sequence: spell-checker suggestions, then format-specific
        /// entries, then the common edit and print entries, and finally the _OnConfigureContextMenu
        /// hook.
        /// </summary>
        protected override void ConfigureContextMenu()
        {
            base.ConfigureContextMenu();
            ConfigureSpellCheckerMenu();

            switch (TextFormat)
            {
                case FormatType.Plain:
                    PlainTextContextMenu();
                    break;
                case FormatType.Rtf:
                    RtfContextMenu();
                    break;
                case FormatType.Html:
                    HtmlContextMenu();
                    break;
                default:
                    //nichts
                    break;
            }

            CommonContextMenu();
            _OnConfigureContextMenu();
        }

        /// <summary>
        /// Editing entries (text block, undo, redo, cut, paste, spell-checker language) are added
        /// only when the control is not read-only. Copy and print are added in either case, so a
        /// read-only control still offers copying and printing.
        /// </summary>
        private void CommonContextMenu()
        {
            if (!ReadOnly)
            {
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("insertTextBlock"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddSeparator();
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("undo"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("redo"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddSeparator();
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("cut"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
            }
            _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("copy"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
            if (!ReadOnly)
            {
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("paste"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                ConfigureSpellCheckerLanguageMenu();
            }
            m_ContextMenuManager.AddSeparator();
            _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("print"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
        }

        /// <summary>
        /// HTML content shows the same formatting menu as RTF.
        /// </summary>
        private void HtmlContextMenu()
        {
            RtfContextMenu();
        }

        /// <summary>
        /// Adds the formatting entries only for an editable control. Bold, italic and underline are
        /// shown as check buttons that reflect the selection or the character at the caret. The
        /// alignment submenu takes its icon from the current paragraph's alignment.
        /// </summary>
        private void RtfContextMenu()
        {
            if (!ReadOnly)
            {
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("font"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("fontColor"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("fontBackColor"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                CharacterProperties newProperties = null;
                // With a selection, the selection's character properties are read. Without one,
                // the one-character range at the caret is used so the check marks match the
                // character there.
                if (TextEditor.Document.Selection.Length > 0)
                {
                    newProperties = TextEditor.Document.BeginUpdateCharacters(range: this.TextEditor.Document.Selection);
                }
                else
                {
                    newProperties = TextEditor.Document.BeginUpdateCharacters(position: TextEditor.Document.CaretPosition, length: 1);
                }
                MenuItem bold = m_ContextMenuManager.AddCommandButton(command: m_CommandManager.GetCommand("bold"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                // The properties are nullable: null means the range mixes values, such as a
                // selection that is only half bold, and leaves the button unchecked.
                bold.Checked = newProperties.Bold != null && (bool)newProperties.Bold;
                MenuItem italic = m_ContextMenuManager.AddCommandButton(command: m_CommandManager.GetCommand("italic"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                italic.Checked = newProperties.Italic != null && (bool)newProperties.Italic;
                MenuItem underline = m_ContextMenuManager.AddCommandButton(command: m_CommandManager.GetCommand("underline"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                underline.Checked = newProperties.Underline != null && newProperties.Underline != UnderlineType.None;
                // Closes the character update started above. Every BeginUpdateCharacters must be
                // matched by this call, even though nothing was changed.
                TextEditor.Document.EndUpdateCharacters(properties: newProperties);
                m_ContextMenuManager.AddSeparator();


                // Stays empty for any alignment not listed below, and the submenu then has no
                // icon. For example, a centered paragraph gives the submenu the icon of the
                // centerAlign command.
                string pictureID = "";
                switch (this.TextEditor.Document.Paragraphs.Get(position: TextEditor.Document.CaretPosition).Alignment)
                {
                    case ParagraphAlignment.Center:
                        pictureID = m_CommandManager.GetCommand("centerAlign").PictureID;
                        break;
                    case ParagraphAlignment.Justify:
                        pictureID = m_CommandManager.GetCommand("justifyAlign").PictureID;
                        break;
                    case ParagraphAlignment.Left:
                        pictureID = m_CommandManager.GetCommand("leftAlign").PictureID;
                        break;
                    case ParagraphAlignment.Right:
                        pictureID = m_CommandManager.GetCommand("rightAlign").PictureID;
                        break;
                }

                // The "aligment" key is used as it stands and must match the localization entry of
                // that name.
                MenuItem mnAligment = m_ContextMenuManager.AddMenuItem("aligment", m_Localization["aligment"], "", pictureID);
                _ = m_ContextMenuManager.AddCommandToMenuItem(menuItem: mnAligment, command: m_CommandManager.GetCommand("justifyAlign"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommandToMenuItem(menuItem: mnAligment, command: m_CommandManager.GetCommand("leftAlign"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommandToMenuItem(menuItem: mnAligment, command: m_CommandManager.GetCommand("centerAlign"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommandToMenuItem(menuItem: mnAligment, command: m_CommandManager.GetCommand("rightAlign"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("incIndent"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("decIndent"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("paragraph"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddSeparator();

                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("bullets"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("numbering"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddSeparator();

                MenuItem mnImageInsert = m_ContextMenuManager.AddMenuItem("insertImage", m_Localization["insertImage"], "", "picture");
                _ = m_ContextMenuManager.AddCommandToMenuItem(menuItem: mnImageInsert, command: m_CommandManager.GetCommand("fromFile"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                _ = m_ContextMenuManager.AddCommandToMenuItem(menuItem: mnImageInsert, command: m_CommandManager.GetCommand("fromDocMng"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));

                // Hyperlink and anchor entries appear only while hyperlink detection is on, which
                // the DetectUrls edit property or the layout stream can switch off.
                if (HyperlinksActive)
                {
                    m_ContextMenuManager.AddSeparator();
                    _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("insertHyperlink"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                    _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("editHyperlink"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                    _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("deleteHyperlink"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));

                    m_ContextMenuManager.AddSeparator();
                    _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("addAnchor"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                    _ = m_ContextMenuManager.AddCommand(command: m_CommandManager.GetCommand("deleteAnchor"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                }
                m_ContextMenuManager.AddSeparator();
            }
        }

        /// <summary>
        /// Plain text gets no formatting entries, only the common ones.
        /// </summary>
        private void PlainTextContextMenu()
        {
            //nichts
        }

        /// <summary>
        /// Does nothing without a bound property. The value is cast to string, so a non-string
        /// value throws, and that error, like any load failure, is only logged. If the loaded
        /// document has no text and a fallback default exists, the default is loaded in its place
        /// as placeholder content.
        /// </summary>
        protected override void LoadContent()
        {
            if (BusinessProperty != null)
            {
                tsTextEditors.TraceEvent(eventType: TraceEventType.Verbose, id: 0, format: "Loading editor content from property [{0}] in format {1} ...", PropertyName, m_TextFormat);
                try
                {
                    string content = (string)BusinessProperty.Value;
                    switch (m_TextFormat)
                    {
                        case FormatType.Plain:
                            LoadPlainText(content: content);
                            break;
                        case FormatType.Rtf:
                            LoadRtfText(content: content);
                            break;
                        case FormatType.Html:
                            LoadHtmlText(content: content);
                            break;
                    }
                    // The check uses the editor text after loading, so a null, empty or
                    // content-free value all lead to the fallback.
                    if (TextEditor.Text == "" && BusinessProperty.FallbackDefaultValue != null)
                    {
                        LoadDefaultContent(defaultContent: (string)BusinessProperty.FallbackDefaultValue);
                    }
                }
                catch (Exception ex)
                {
                    tsControls.TraceEvent(eventType: TraceEventType.Error, id: 1, format: "Failed to load content into rtf editor: {0}", ex);
                }
            }
        }

        /// <summary>
        /// An empty default is ignored. Otherwise the default is loaded in the current format and
        /// flagged as placeholder content with its own style. Modified is cleared so it is not
        /// saved unless the user clicks into it (see OnMouseClick) or edits it.
        /// </summary>
        protected override void LoadDefaultContent(string defaultContent)
        {
            if (defaultContent != "")
            {
                switch (m_TextFormat)
                {
                    case FormatType.Plain:
                        LoadPlainText(content: defaultContent);
                        break;
                    case FormatType.Rtf:
                        LoadRtfText(content: defaultContent);
                        break;
                    case FormatType.Html:
                        LoadHtmlText(content: defaultContent);
                        break;
                }
                m_IsDefaultContentSet = true;
                ApplyStyleForDefaultText();
                Modified = false;
            }
        }

        /// <summary>
        /// HTML is stored as RTF, so loading uses the RTF path, which also converts BW2 HTML input.
        /// </summary>
        private void LoadHtmlText(string content)
        {
            LoadRtfText(content: content);
        }

        /// <summary>
        /// BW2 HTML input is first converted to RTF and gets the default style after loading. The
        /// result is loaded as an RTF document if it is RTF, and as plain text otherwise. Null or
        /// empty content clears the editor.
        /// </summary>
        private void LoadRtfText(string content)
        {
            bool appliedDefaultStyle = false;
            if (!string.IsNullOrEmpty(value: content))
            {
                if (FormattedTextConverter.IsBW2Html(content))
                {
                    appliedDefaultStyle = true;
                    content = FormattedTextConverter.ConvertBW2HtmlToRtf(content);
                }
                if (FormattedTextConverter.IsRtf(content))
                {
                    LoadRtfDocument(content);
                }
                else
                {
                    LoadTextDocument(content: content);
                }
            }
            else
            {
                TextEditor.Text = string.Empty;
            }

            if (appliedDefaultStyle)
            {
                ApplyDefaultStyle();
            }
        }

        /// <summary>
        /// Formatting is stripped. RTF input (including BW2 HTML converted to RTF) is first loaded
        /// as a document only to read its plain text, which is then loaded again as text. For
        /// example, an RTF string whose visible text is "Hello" ends up as the plain text "Hello".
        /// </summary>
        private void LoadPlainText(string content)
        {
            bool appliedDefaultStyle = false;
            if (!string.IsNullOrEmpty(value: content))
            {
                if (FormattedTextConverter.IsBW2Html(content))
                {
                    appliedDefaultStyle = true;
                    content = FormattedTextConverter.ConvertBW2HtmlToRtf(content);
                }
                if (FormattedTextConverter.IsRtf(content))
                {
                    LoadRtfDocument(content);
                    content = TextEditor.Document.Text;
                }
                LoadTextDocument(content: content);
            }
            else
            {
                TextEditor.Text = string.Empty;
            }

            // Applied after the final text load so the style covers the plain text that replaced
            // the RTF document.
            if (appliedDefaultStyle)
            {
                ApplyDefaultStyle();
            }
        }

        /// <summary>
        /// Writes only when Modified is set, a property is bound, the control is editable and no
        /// write is already running. Plain stores the document text; Rtf and Html store RTF text.
        /// An empty document, or one whose stored text equals the fallback default, is saved as an
        /// empty string so the placeholder is never persisted.
        /// </summary>
        protected override void UpdateProperty(IUpdateParameter updateParameter = null)
        {
            if (Modified)
            {
                tsTextEditors.TraceEvent(eventType: TraceEventType.Verbose, id: 0, format: "Updating property [{0}] with editor content in format {1} ...", PropertyName, m_TextFormat);
                try
                {
                    if (BusinessProperty != null && !ReadOnly && !m_InSetProperty)
                    {
                        // Set before the write because assigning BusinessProperty.Value can raise
                        // OnPropertyChanged, which would otherwise reload the editor with the text
                        // just saved.
                        m_InSetProperty = true;
                        string defaultText = null;
                        if (BusinessProperty.FallbackDefaultValue != null)
                        {
                            defaultText = (string)BusinessProperty.FallbackDefaultValue;
                        }
                        switch (m_TextFormat)
                        {
                            case FormatType.Plain:
                                // For example, with a default of "Enter notes" and document text
                                // "Enter notes", the else branch stores "" instead of the
                                // placeholder.
                                if (!TextEditor.Document.IsEmpty &&
                                    (string.IsNullOrEmpty(value: defaultText) || (!string.IsNullOrEmpty(value: defaultText) && !defaultText.Equals(value: TextEditor.Document.Text))))
                                {
                                    BusinessProperty.Value = TextEditor.Document.Text;
                                }
                                else
                                {
                                    BusinessProperty.Value = string.Empty;
                                }
                                break;
                            case FormatType.Rtf:
                                if (!TextEditor.Document.IsEmpty &&
                                    (string.IsNullOrEmpty(value: defaultText) || (!string.IsNullOrEmpty(value: defaultText) && !defaultText.Equals(value: TextEditor.Document.RtfText))))
                                {
                                    BusinessProperty.Value = TextEditor.Document.RtfText;
                                }
                                else
                                {
                                    BusinessProperty.Value = string.Empty;
                                }
                                break;
                            case FormatType.Html:
                                if (!TextEditor.Document.IsEmpty &&
                                    (string.IsNullOrEmpty(value: defaultText) || (!string.IsNullOrEmpty(value: defaultText) && !defaultText.Equals(value: TextEditor.Document.RtfText))))
                                {
                                    BusinessProperty.Value = TextEditor.Document.RtfText;
                                }
                                else
                                {
                                    BusinessProperty.Value = string.Empty;
                                }
                                break;
                        }
                        // Cleared only after a successful write. If an exception is thrown,
                        // Modified stays true and the next call tries again.
                        Modified = false;
                    }
                }
                catch (Exception ex)
                {
                    tsControls.TraceEvent(eventType: TraceEventType.Error, id: 1, format: "Failed to save rtf-editor content to the source property: {0}", ex);
                }
                finally
                {
                    m_InSetProperty = false;
                }
            }
        }

        /// <summary>
        /// Saves the content when focus leaves, unless leaving was cancelled, the control cannot
        /// take focus, or it is read-only.
        /// </summary>
        protected override void OnLeave(ref bool cancel)
        {
            base.OnLeave(ref cancel);
            if (!cancel && CanReceiveFocus && !ReadOnly)
            {
                UpdateProperty();
            }
        }

        /// <summary>
        /// Applies a changed designer property. TextFormat arrives boxed and is converted with
        /// Convert.ToByte before the cast, so both an enum value and a numeric value work. Setting
        /// it goes through the TextFormat setter and therefore reconfigures and reloads.
        /// </summary>
        protected override void OnEditPropertyChanged(ref BusinessItem EditItem, string Name, object NewValue)
        {
            base.OnEditPropertyChanged(ref EditItem, Name, NewValue);
            switch (Name)
            {
                case "ReadOnly":
                    m_ReadOnly = (bool)NewValue;
                    OnReadOnlyChanged();
                    break;
                case "TextFormat":
                    TextFormat = (FormatType)System.Convert.ToByte(value: NewValue);
                    break;
                case "DetectUrls":
                    HyperlinksActive = (bool)NewValue;
                    break;
                case "SpellcheckerActive":
                    SpellCheckerActive = (bool)NewValue;
                    break;
                default:
                    //nichts
                    break;
            }
        }

        protected override void OnFillEditProperties(ref BusinessItem EditItem)
        {
            base.OnFillEditProperties(ref EditItem);
            // The control's own flag is shown, not the combined ReadOnly getter, so editing and
            // saving the value round-trips only m_ReadOnly.
            EditItem.Properties["ReadOnly"].Value = m_ReadOnly;
            EditItem.Properties["TextFormat"].Value = TextFormat;
            EditItem.Properties["DetectUrls"].Value = HyperlinksActive;
            EditItem.Properties["SpellcheckerActive"].Value = SpellCheckerActive;
        }

        /// <summary>
        /// Reads this control's fields in the exact order OnGetLayoutStream writes them: format
        /// byte, read-only flag, hyperlink flag, spell-check flag. A stream that ends early throws,
        /// and the catch keeps the fields read before the failure while the rest keep their current
        /// values. ResizeControl runs in every case.
        /// </summary>
        protected override void OnSetLayoutStream(ref System.IO.BinaryReader Reader)
        {
            base.OnSetLayoutStream(Reader: ref Reader);
            try
            {
                this.TextFormat = (FormatType)Reader.ReadByte();
                this.m_ReadOnly = Reader.ReadBoolean();
                OnReadOnlyChanged();

                HyperlinksActive = Reader.ReadBoolean();
                SpellCheckerActive = Reader.ReadBoolean();
            }
            catch
            {
                // reader seams to be in the wrong format
            }
            ResizeControl();
        }

        /// <summary>
        /// Writes the integer 10 before the base layout, then this control's fields. The order must
        /// match the reads in OnSetLayoutStream. The format is stored as a single byte holding the
        /// enum value.
        /// </summary>
        protected override void OnGetLayoutStream(ref System.IO.BinaryWriter Writer)
        {
            Writer.Write(value: 10);
            base.OnGetLayoutStream(Writer: ref Writer);
            Writer.Write(value: (byte)this.TextFormat);
            Writer.Write(value: this.m_ReadOnly);
            Writer.Write(value: this.m_HyperlinksActive);
            Writer.Write(value: this.m_SpellCheckerActive);
        }
    }
}
