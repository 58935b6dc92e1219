/*
 * Edits plain text with syntax coloring and binds it to a business property. LoadContent fills the
 * document from the property's string value. UpdateProperty writes the document text back when it
 * is modified, and m_InSetProperty stops that write from reloading the editor through
 * OnPropertyChanged. TextFormat picks the highlight service: SqlSyntaxHighlightService colors by
 * regex and keyword search, and StandartSyntaxHighlightService colors from DevExpress CodeParser
 * tokens for Xml and Vb. In SQL mode, typing "[{" starts a completion session: candidates come
 * from ispc.AutoComplete, the rest of the chosen one is inserted after the caret as selected text,
 * and keyboard handlers move through, accept or abort it. Layout streams store the format as a
 * byte after a version marker.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.BusinessObjects;
using System.Windows.Forms;
using DevExpress.XtraRichEdit;
using OblaTec.BW2Browser.Controls;
using DevExpress.XtraRichEdit.Services;
using DevExpress.XtraRichEdit.API.Native;
using System.Text.RegularExpressions;
using System.Drawing;
using Nortavex.DocumentServer;
using System.ComponentModel;
using DevExpress.CodeParser;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using Nortavex.Controls.TextEditor;
using DevExpress.XtraRichEdit.Commands;
using System.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using System.Collections;
using DevExpress.Portable;
using DevExpress.XtraBars;
using System.IO;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Controls
{
    #region syntax editor

    [DesignerCategory("TextControls")]
    public class SyntaxTextEditorControl : TextEditorControl, IPropertyControl, ICaptionControl, ISyntaxEditorControl
    {
        #region syntax editor control

        #region enumerates

        /// <summary>
        /// The numeric values (Text 0, Xml 1, Vb 2, Sql 3) are stored as a byte in layout streams
        /// and arrive as numbers through edit properties. Reordering or inserting members changes
        /// how saved layouts are read.
        /// </summary>
        public enum FormatType
        {
            Text,
            Xml,
            Vb,
            Sql
        }

        #endregion

        #region members

        FormatType m_TextFormat = FormatType.Text;

        /// <summary>
        /// Turns the completion feature on. The popup form and list are created lazily when it
        /// becomes true and disposed when it becomes false.
        /// </summary>
        bool m_IntelliSenseActive = false;
        InactiveWindowsForm m_IntelliSenseControl = null;
        ListBox m_IntelliSenseList = null;
        /// <summary>
        /// Raw candidate strings in sorted order, each starting with the two-character "[{" opener
        /// and ending with a two-character closer. It starts as an empty array so its Length and
        /// Array.Clear work before the first lookup.
        /// </summary>
        string[] m_Completions = null;
        /// <summary>
        /// Index into m_Completions of the candidate currently inserted and highlighted; 0 when a
        /// session starts or ends.
        /// </summary>
        int m_CompletionNum = 0;
        /// <summary>
        /// True while a completion session is open, that is, between its trigger and its accept or
        /// abort.
        /// </summary>
        bool m_IntelliSenseVisible = false;
        /// <summary>
        /// Set only while UpdateProperty writes to the bound property, so that change notifications
        /// raised by that write are ignored.
        /// </summary>
        bool m_InSetProperty = false;
        #endregion

        #region properties

        /// <summary>
        /// Setting Sql also enables IntelliSense, but switching to another format later does not
        /// disable it. Each set installs a new highlight service, and while the editor is visible
        /// it reloads the document from the bound property, replacing the current text.
        /// </summary>
        public FormatType TextFormat
        {
            get { return m_TextFormat; }
            set
            {
                m_TextFormat = value;

                if (m_TextFormat == FormatType.Sql)
                    IntelliSenseActive = true;
                InitHighlightService();

                if (TextEditor.Visible)
                    LoadContent();
            }
        }

        /// <summary>
        /// Disabling disposes the popup and sets its fields to null, so enabling again builds a
        /// fresh popup.
        /// </summary>
        public bool IntelliSenseActive
        {
            get { return m_IntelliSenseActive; }
            set
            {
                m_IntelliSenseActive = value;
                if (m_IntelliSenseActive)
                {
                    if (m_IntelliSenseControl == null)
                        InitIntelliSense();
                }
                else
                    DisposeIntelliSense();
            }
        }
        #endregion

        #region constructors

        /// <summary>
        /// Registers a "SyntaxEdit" style with a monospaced 10-point font and the document's
        /// default colors. SetDefaultStyle later applies it by that name.
        /// </summary>
        public SyntaxTextEditorControl(ControlContainer c)
            : base(c)
        {
            EditItemGUID = "4dedc278-52db-410b-80c5-0c74ca8e2d19";
            // Set required styles:
            if (m_Styles != null)
            {
                TextStyle s = new TextStyle();
                s.Name = "SyntaxEdit";
                s.FontName = "Courier New";
                s.BackColor = TextEditor.Document.DefaultCharacterProperties.BackColor.Value;
                s.Color = TextEditor.Document.DefaultCharacterProperties.ForeColor.Value;
                s.BulletIndent = "";
                s.FontSize = 10;
                s.Bold = false;
                s.Italic = false;
                s.Underline = false;
                s.TextAlign = 0;
                s.TextIndent = 0;

                m_Styles.Add(s.Name, s);
            }
        }
        #endregion

        #region internal functions

        /// <summary>
        /// Hyphenation is suppressed so that code lines are never broken with inserted hyphens.
        /// </summary>
        public override void SetDefaultStyle()
        {
            SetStyle("SyntaxEdit");
            TextEditor.Document.DefaultParagraphProperties.SuppressHyphenation = true;
        }

        /// <summary>
        /// Removes key bindings inherited from the rich-text editor, mostly formatting and layout
        /// commands that mean nothing in plain text. Dropping Ctrl+Space lets IntelliSenseKeyDown
        /// use it to toggle completion, and dropping Tab and Shift+Tab leaves Tab to the completion
        /// accept logic.
        /// </summary>
        protected override void InitShortcuts()
        {
            base.InitShortcuts();

            TextEditor.RemoveShortcutKey(Keys.Control | Keys.Alt, Keys.Subtract);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Right);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Oemcomma);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.OemPeriod);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Oemplus);
            TextEditor.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Return);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.D1);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.D2);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.D5);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.Return);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.K);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.OemCloseBrackets);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.OemOpenBrackets);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.Oemplus);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.Space);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.Subtract);
            TextEditor.RemoveShortcutKey(Keys.Shift, Keys.Return);
            TextEditor.RemoveShortcutKey(Keys.Shift, Keys.Space);
            TextEditor.RemoveShortcutKey(Keys.Shift, Keys.Tab);
            TextEditor.RemoveShortcutKey(Keys.None, Keys.Tab);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.P);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.D);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.B);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.I);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.U);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.L);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.E);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.R);
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.J);
        }

        protected override void InitCommands()
        {
            base.InitCommands();
            ConfigureCommands();
        }

        protected override void ConfigureCommands()
        {
            base.ConfigureCommands();
            TextCommands();
        }

        /// <summary>
        /// Registers the commands under the keys "undo", "redo", "cut", "copy", "paste",
        /// "paragraph" and "find"; ConfigureContextMenu looks them up by these exact keys. A
        /// failure is traced and not rethrown, so initialization continues.
        /// </summary>
        private void TextCommands()
        {
            try
            {
                m_CommandManager.CreateCommand(new UndoCommand(TextEditor), "undo", GetTranslation("undo"), "", "undo", Keys.None, Keys.None);
                m_CommandManager.CreateCommand(new RedoCommand(TextEditor), "redo", GetTranslation("redo"), "", "redo", Keys.None, Keys.None);
                m_CommandManager.CreateCommand(new TextEditorCutSelectionCommand(TextEditor), "cut", GetTranslation("cut"), "", "cut", Keys.None, Keys.None);
                m_CommandManager.CreateCommand(new TextEditorCopySelectionCommand(TextEditor), "copy", GetTranslation("copy"), "", "copy", Keys.None, Keys.None);
                m_CommandManager.CreateCommand(new TextEditorPasteSelectionCommand(TextEditor), "paste", GetTranslation("paste"), "", "paste", Keys.None, Keys.None);
                m_CommandManager.CreateCommand(new ShowParagraphFormCommand(TextEditor), "paragraph", GetTranslation("paragraph"), "", "paragraph", Keys.None, Keys.None);
                m_CommandManager.CreateCommand(new FindCommand(TextEditor), "find", GetTranslation("find"), "", "find", Keys.None, Keys.None);
            }
            catch (Exception ex)
            {
                tsTextEditors.Error1(ex, "Failed to initialize editor commands");
            }
        }

        /// <summary>
        /// In read-only mode only Copy is added after the base items. Otherwise the undo/redo,
        /// clipboard and paragraph/find groups are added, split by separators.
        /// _OnConfigureContextMenu runs last so it sees the complete menu.
        /// </summary>
        protected override void ConfigureContextMenu()
        {
            base.ConfigureContextMenu();

            if (!ReadOnly)
            {
                m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("undo"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("redo"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddSeparator();
                m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("cut"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
            }
            m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("copy"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
            if (!ReadOnly)
            {
                m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("paste"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddSeparator();
                m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("paragraph"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
                m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("find"), new MenuItem.OnClickEventHandler(OnContextMenuItemClick));
            }
            _OnConfigureContextMenu();
        }

        protected override void InitLocalization()
        {
            base.InitLocalization();

            // Links the "find" key used by TextCommands to the "FindReplace" translation entry.
            AddLocalization("find", "FindReplace");
        }

        /// <summary>
        /// Uses the draft view with a small left padding and a very wide page, so long code lines
        /// are laid out without wrapping except at extreme lengths. Modified is cleared so this
        /// setup does not count as a user edit.
        /// </summary>
        protected override void InitRichEdit()
        {
            base.InitRichEdit();

            TextEditor.BeginUpdate();
            TextEditor.ActiveViewType = RichEditViewType.Draft;
            TextEditor.Views.DraftView.Padding = new PortablePadding(2, 0, 0, 0);
            TextEditor.Document.Sections[0].Page.Width = 200000;
            TextEditor.EndUpdate();
            Modified = false;
        }

        /// <summary>
        /// Each of the four FormatType values maps to a service. A value outside the enum, such as
        /// a byte of 7 read from a stream, leaves hs null and keeps the previously installed
        /// service.
        /// </summary>
        protected void InitHighlightService()
        {
            SyntaxEditorHighlightService hs = null;
            switch (m_TextFormat)
            {
                case FormatType.Text:
                case FormatType.Xml:
                case FormatType.Vb:
                    hs = new StandartSyntaxHighlightService(TextEditor, m_TextFormat);
                    break;
                case FormatType.Sql:
                    hs = new SqlSyntaxHighlightService(TextEditor);
                    break;
            }
            if (hs != null)
            {
                TextEditor.BeginUpdate();
                TextEditor.ReplaceService<ISyntaxHighlightService>(hs);
                TextEditor.EndUpdate();
            }

        }

        /// <summary>
        /// Reloads the document when the bound property changes from outside. If UpdateProperty's
        /// own write raises this notification, m_InSetProperty is set and the editor keeps its text
        /// and caret.
        /// </summary>
        protected override void OnPropertyChanged(OblaTec.BW2Browser.BusinessObjects.BusinessProperty sender, object OldValue)
        {
            if (!m_InSetProperty)
            {
                tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Reloading syntax editor content has been triggered by OnProperyChange event");
                LoadContent();
            }
        }

        /// <summary>
        /// Does nothing without a bound property. A null or non-string value loads as empty text.
        /// The view, page width and default style are applied again after loading and Modified is
        /// cleared. Any failure is traced and leaves the editor as it was.
        /// </summary>
        protected override void LoadContent()
        {
            if (BusinessProperty != null)
            {
                tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Loading syntax editor content from property [{0}] in format {1} ...",
                    PropertyName, m_TextFormat);

                try
                {
                    LoadTextDocument(BusinessProperty.Value as string ?? string.Empty);
                    TextEditor.ActiveViewType = RichEditViewType.Draft;
                    TextEditor.Views.DraftView.Padding = new PortablePadding(2, 0, 0, 0);
                    TextEditor.Document.Sections[0].Page.Width = 200000;
                    SetDefaultStyle();
                    Modified = false;
                }
                catch (Exception ex)
                {
                    tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to load content into syntax editor: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Writes back only when Modified. Plain document text is stored, with no formatting.
        /// Modified is cleared only after a successful write, so a failed or skipped write
        /// (read-only, no property) stays pending. The finally block always clears m_InSetProperty.
        /// </summary>
        protected override void UpdateProperty(IUpdateParameter updateParameter = null)
        {
            if (Modified)
            {
                tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Updating property [{0}] with editor content in format {1} ...",
                    PropertyName, m_TextFormat);

                try
                {
                    if (BusinessProperty != null && !ReadOnly && !m_InSetProperty)
                    {
                        m_InSetProperty = true;
                        BusinessProperty.Value = TextEditor.Document.Text;
                        Modified = false;
                    }
                }
                catch (Exception ex)
                {
                    tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to save rtf-editor content to the source property: {0}", ex);
                }
                finally
                {
                    m_InSetProperty = false;
                }
            }
        }

        /// <summary>
        /// Commits edits only when the base did not cancel leaving and the control is focusable and
        /// editable. An open completion popup is closed in every case.
        /// </summary>
        protected override void OnLeave(ref bool cancel)
        {
            base.OnLeave(ref cancel);
            if (!cancel
                && CanReceiveFocus 
                && !ReadOnly)
            {
                UpdateProperty();
            }
            if (IntelliSenseActive && m_IntelliSenseVisible)
                AbortIntelliSense();
        }

        /// <summary>
        /// Disposes the popup before the base teardown so its list handlers are detached first.
        /// </summary>
        protected override void OnDispose()
        {
            if (IntelliSenseActive)
                DisposeIntelliSense();

            base.OnDispose();
        }

        /// <summary>
        /// The base handler runs first, then the completion logic, which may mark the key handled.
        /// </summary>
        protected override void OnKeyDown(object sender, KeyEventArgs e)
        {
            base.OnKeyDown(sender, e);
            IntelliSenseKeyDown(e);
        }

        protected override void OnKeyPress(object sender, KeyPressEventArgs e)
        {
            base.OnKeyPress(sender, e);
            IntelliSenseKeyPress(e);
        }

        protected override void OnMouseUp(object sender, MouseEventArgs e)
        {
            base.OnMouseUp(sender, e);
            IntelliSenseMouseUp();
        }

        /// <summary>
        /// Builds a borderless, topmost popup that stays out of the taskbar, owned by the editor's
        /// form (null if the editor is not yet on a form), holding a list that fills it. List
        /// events feed the same selection and accept paths as the editor keys.
        /// </summary>
        private void InitIntelliSense()
        {
            m_IntelliSenseControl = new InactiveWindowsForm();
            m_IntelliSenseControl.ShowInTaskbar = false;
            m_IntelliSenseControl.StartPosition = FormStartPosition.Manual;
            m_IntelliSenseControl.Visible = false;
            m_IntelliSenseControl.TopMost = true;
            m_IntelliSenseControl.Owner = TextEditor.FindForm();
            m_IntelliSenseControl.ControlBox = false;
            m_IntelliSenseControl.FormBorderStyle = FormBorderStyle.None;

            m_IntelliSenseList = new ListBox();
            m_IntelliSenseList.IntegralHeight = false;
            m_IntelliSenseList.Cursor = Cursors.Hand;
            m_IntelliSenseList.Dock = DockStyle.Fill;
            m_IntelliSenseList.DoubleClick += new EventHandler(m_IntelliSenseList_DoubleClick);
            m_IntelliSenseList.SelectedIndexChanged += new EventHandler(m_IntelliSenseList_SelectedIndexChanged);
            m_IntelliSenseList.KeyDown += new KeyEventHandler(m_IntelliSenseList_KeyDown);
            m_IntelliSenseList.KeyPress += new KeyPressEventHandler(m_IntelliSenseList_KeyPress);

            m_IntelliSenseControl.Controls.Add(m_IntelliSenseList);

            ContainsSQL = true;

            GetIntelliSenseMenuItems(MenuItem.Add("intellisence", "intellisence"));
            // Start with an empty candidate set so later Length checks and Array.Clear calls have
            // an array to work on.
            m_Completions = new string[] { };
        }

        /// <summary>
        /// Keys typed while the list has focus are sent back to the editor and handled as if typed
        /// there.
        /// </summary>
        private void m_IntelliSenseList_KeyPress(object sender, KeyPressEventArgs e)
        {
            TextEditor.Focus();
            IntelliSenseKeyPress(e);
        }

        private void m_IntelliSenseList_KeyDown(object sender, KeyEventArgs e)
        {
            TextEditor.Focus();
            IntelliSenseKeyDown(e);
        }
        
        /// <summary>
        /// Reacts only when the list itself has focus, that is, when the user picks an item.
        /// SelectedIndex assignments made by ShowIntelliSense and UpdateIntelliSense happen while
        /// the editor has focus, so they do not loop back here.
        /// </summary>
        private void m_IntelliSenseList_SelectedIndexChanged(object sender, EventArgs e)
        {
            if ((sender as ListBox).Focused)
            {
                m_CompletionNum = m_IntelliSenseList.SelectedIndex;
                UpdateIntelliSense();
            }
        }
        /// <summary>
        /// Double-clicking inserts the clicked candidate and then accepts it immediately.
        /// </summary>
        private void m_IntelliSenseList_DoubleClick(object sender, EventArgs e)
        {
            m_CompletionNum = m_IntelliSenseList.SelectedIndex;
            UpdateIntelliSense();
            AcceptIntelliSense();
        }

        /// <summary>
        /// Detaches all four list handlers before disposing. Both fields are set to null, so a
        /// second call does nothing.
        /// </summary>
        private void DisposeIntelliSense()
        {
            if (m_IntelliSenseList != null)
            {
                m_IntelliSenseList.SelectedIndexChanged -= new EventHandler(m_IntelliSenseList_SelectedIndexChanged);
                m_IntelliSenseList.KeyDown -= new KeyEventHandler(m_IntelliSenseList_KeyDown);
                m_IntelliSenseList.DoubleClick -= new EventHandler(m_IntelliSenseList_DoubleClick);
                m_IntelliSenseList.KeyPress -= new KeyPressEventHandler(m_IntelliSenseList_KeyPress);
                m_IntelliSenseList.Dispose();
                m_IntelliSenseList = null;
            }

            if (m_IntelliSenseControl != null)
            {
                m_IntelliSenseControl.Dispose();
                m_IntelliSenseControl = null;
            }
        }

        /// <summary>
        /// Ctrl+Space toggles a session. Closing moves the caret to the end of the selection, which
        /// keeps the inserted completion as text. Opening runs CheckForCompletion, which closes
        /// again unless "[{" precedes the caret. The other keys apply only while a session with
        /// candidates is open.
        /// </summary>
        private void IntelliSenseKeyDown(KeyEventArgs e)
        {
            if (m_IntelliSenseActive)
            {
                if (e.KeyCode == Keys.Space
                    && e.Modifiers == Keys.Control)
                {
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                    if (m_IntelliSenseVisible)
                    {
                        m_IntelliSenseVisible = false;
                        m_CompletionNum = 0;
                        Array.Clear(m_Completions, 0, m_Completions.Length);
                        HideIntelliSense();
                        TextEditor.Document.CaretPosition = TextEditor.Document.CreatePosition(TextEditor.Document.Selection.Start.ToInt() + TextEditor.Document.Selection.Length);
                    }
                    else
                    {
                        m_IntelliSenseVisible = true;
                        CheckForCompletion();
                    }
                }
                else if (m_Completions.Length >= 1 && m_IntelliSenseVisible)
                {
                    // Navigation wraps around. With 3 candidates maxCompletion is 2, so Up from 0
                    // goes to 2 and Down from 2 goes to 0. PageDown (Keys.Next) jumps to the last
                    // candidate and PageUp (Keys.Prior) to the first.
                    int maxCompletion = m_Completions.GetUpperBound(0);

                    if (e.KeyCode == Keys.Up)
                    {
                        e.Handled = true;
                        if (m_CompletionNum == 0)
                            m_CompletionNum = maxCompletion;
                        else
                            m_CompletionNum--;
                        UpdateIntelliSense();
                    }

                    if (e.KeyCode == Keys.Down)
                    {
                        e.Handled = true;
                        if (m_CompletionNum == maxCompletion)
                            m_CompletionNum = 0;
                        else
                            m_CompletionNum++;
                        UpdateIntelliSense();
                    }
                    if (e.KeyCode == Keys.Next)
                    {
                        e.Handled = true;
                        m_CompletionNum = maxCompletion;
                        UpdateIntelliSense();
                    }
                    if (e.KeyCode == Keys.Prior)
                    {
                        e.Handled = true;
                        m_CompletionNum = 0;
                        UpdateIntelliSense();
                    }
                    if (e.KeyCode == Keys.Return
                        || e.KeyCode == Keys.Tab)
                    {
                        AcceptIntelliSense();
                        e.Handled = true;
                    }
                    // Ctrl+Left moves the selection start one character back into the typed prefix
                    // and queries again with the shorter prefix. Ctrl+Right does the reverse.
                    // Plain Left or Right ends the session.
                    if (e.KeyCode == Keys.Left)
                    {
                        if (e.Control)
                        {
                            e.Handled = true;
                            SelectText(TextEditor.Document.Selection.Start.ToInt() - 1, TextEditor.Document.Selection.Length + 1);
                            CheckForCompletion();
                        }
                        else
                            AbortIntelliSense();
                    }
                    if (e.KeyCode == Keys.Right)
                    {
                        if (e.Control)
                        {
                            e.Handled = true;
                            SelectText(TextEditor.Document.Selection.Start.ToInt() + 1, TextEditor.Document.Selection.Length - 1);
                            CheckForCompletion();
                        }
                        else
                            AbortIntelliSense();
                    }
                    // Backspace and Escape match only without modifiers (KeyData), while Home and
                    // End match with any modifiers (KeyCode). Handled stays false, so each key
                    // still does its normal editor action after the session ends.
                    if (e.KeyData == Keys.Back
                        || e.KeyData == Keys.Escape
                        || e.KeyCode == Keys.Home
                        || e.KeyCode == Keys.End)
                    {
                        AbortIntelliSense();
                    }
                }
            }
        }

        /// <summary>
        /// Typing '{' right after '[' opens a session. The brace is inserted here so that
        /// CheckForCompletion already sees "[{". At position 0 the character at 0 is checked
        /// instead of a previous one. Outside a session every other key press just resets the
        /// completion state.
        /// </summary>
        private void IntelliSenseKeyPress(KeyPressEventArgs e)
        {
            if (m_IntelliSenseActive)
            {
                if (e.KeyChar == '{'
                    && TextEditor.Document.GetText(TextEditor.Document.CreateRange(Math.Max(0, TextEditor.Document.CaretPosition.ToInt() - 1), 1)) == "[")
                {
                    m_IntelliSenseVisible = true;
                    e.Handled = true;
                    InsertText(TextEditor.Document.CaretPosition, e.KeyChar.ToString());
                    CheckForCompletion();
                }
                else if (m_IntelliSenseVisible)
                {
                    if (char.IsWhiteSpace(e.KeyChar))
                    {
                        AbortIntelliSense();
                    }
                    else if (char.IsPunctuation(e.KeyChar))
                    {
                        // If the typed punctuation occurs in the selected completion, the
                        // completion is kept up to and including it. For example, with "ab.cd}]"
                        // selected, typing '.' gives n = 2 and leaves "cd}]" selected. Otherwise
                        // the selection is replaced by the typed character.
                        int n = TextEditor.Document.GetText(TextEditor.Document.Selection).IndexOf(e.KeyChar.ToString(), StringComparison.InvariantCultureIgnoreCase);
                        if (n >= 0)
                            SelectText(TextEditor.Document.Selection.Start.ToInt() + n + 1, TextEditor.Document.Selection.Length - n - 1);
                        else
                        {
                            TextEditor.Document.Delete(TextEditor.Document.Selection);
                            InsertText(TextEditor.Document.Selection.Start, e.KeyChar.ToString());
                        }
                        CheckForCompletion();
                        e.Handled = true;
                    }
                    else if (char.IsSymbol(e.KeyChar) || char.IsLetterOrDigit(e.KeyChar))
                    {
                        // A letter, digit or symbol that matches the first selected character
                        // (ignoring case) only moves the selection one character forward, so the
                        // candidate's letter case is kept. Any other character replaces the
                        // selection. Both paths query again.
                        if (TextEditor.Document.GetText(TextEditor.Document.Selection).IndexOf(e.KeyChar.ToString(), StringComparison.InvariantCultureIgnoreCase) == 0)
                            SelectText(TextEditor.Document.Selection.Start.ToInt() + 1, TextEditor.Document.Selection.Length - 1);
                        else
                        {
                            TextEditor.Document.Delete(TextEditor.Document.Selection);
                            InsertText(TextEditor.Document.Selection.Start, e.KeyChar.ToString());
                        }
                        CheckForCompletion();
                        e.Handled = true;
                    }
                }
                else
                {
                    AbortIntelliSense();
                }
            }
        }

        /// <summary>
        /// Any mouse click in the editor ends an open session.
        /// </summary>
        private void IntelliSenseMouseUp()
        {
            if (m_IntelliSenseActive && m_IntelliSenseVisible)
                AbortIntelliSense();
        }

        /// <summary>
        /// The popup appears just below the caret, aligned to the right edge of the character at
        /// the selection start. Document units are converted to pixels with the editor's DPI, moved
        /// 5 px left and 5 px down, then converted to screen coordinates. Height is item height
        /// times count plus 4, capped at 150: with 13 px items, 5 candidates give 69 px and 20
        /// candidates give 150.
        /// </summary>
        private void ShowIntelliSense(object[] values)
        {
            Point loc = new Point(TextEditor.GetBoundsFromPosition(TextEditor.Document.Selection.Start).Right
                , TextEditor.GetBoundsFromPosition(TextEditor.Document.CaretPosition).Bottom);
            loc = DevExpress.Office.Utils.Units.DocumentsToPixels(loc, TextEditor.DpiX, TextEditor.DpiY);
            loc.X -= 5;
            loc.Y += 5;
            m_IntelliSenseControl.Location = TextEditor.PointToScreen(loc);
            m_IntelliSenseList.Items.Clear();
            m_IntelliSenseList.Items.AddRange(values);
            m_IntelliSenseList.SelectedIndex = m_CompletionNum;
            int maxHeight = 150;
            int maxWidth = 300;
            m_IntelliSenseControl.Size = new Size(maxWidth, Math.Min(maxHeight, m_IntelliSenseList.ItemHeight * values.Length + 4));
            m_IntelliSenseControl.Show();
        }

        /// <summary>
        /// Rewrites the inserted text for the current m_CompletionNum without querying again. Used
        /// when navigation changes the choice.
        /// </summary>
        private void UpdateIntelliSense()
        {
            int startIdx = TextEditor.Document.Selection.Start.ToInt();
            //Counting the number of unicode characters not code points
            int leftChars = TextEditor.Document.GetText(TextEditor.Document.CreateRange(0, startIdx)).Length;
            string prefix = string.Empty;
            string suffix = string.Empty;
            // GetTextParts indexes TextEditor.Text, while InsertCurrentCompletion works in
            // document positions. That is why the string index leftChars and the position startIdx
            // are passed separately.
            if (GetTextParts(leftChars, ref prefix, ref suffix))
            {
                InsertCurrentCompletion(startIdx, prefix, suffix);
                m_IntelliSenseList.SelectedIndex = m_CompletionNum;
            }
        }

        /// <summary>
        /// Only hides the popup; the same form instance is shown again for later sessions.
        /// </summary>
        private void HideIntelliSense()
        {
            m_IntelliSenseControl.Visible = false;
        }

        /// <summary>
        /// Ends the session, then collapses the selection at its end, so the inserted completion
        /// stays as typed text with the caret after it.
        /// </summary>
        private void AcceptIntelliSense()
        {
            AbortIntelliSense();
            SelectText(TextEditor.Document.Selection.Start.ToInt() + TextEditor.Document.Selection.Length, 0);
        }
       
        /// <summary>
        /// Leaves any inserted, selected completion text in the document. Array.Clear sets the
        /// entries to null but keeps the array length.
        /// </summary>
        private void AbortIntelliSense()
        {
            m_CompletionNum = 0;
            Array.Clear(m_Completions, 0, m_Completions.Length);
            m_IntelliSenseVisible = false;
            HideIntelliSense();
        }

        /// <summary>
        /// Trace: with "SELECT [{Cu" before the caret, GetTextParts yields the prefix "[{Cu" and
        /// FillCompletionList returns the matching candidates. The popup shows them, and the rest
        /// of the current candidate is inserted and selected. No "[{" or no candidates ends the
        /// session. Exceptions are traced, not rethrown, since this runs inside key handlers.
        /// </summary>
        private void CheckForCompletion()
        {
            try
            {
                int startIdx = TextEditor.Document.Selection.Start.ToInt();
                //Counting the number of unicode characters not code points
                int leftChars = TextEditor.Document.GetText(TextEditor.Document.CreateRange(0, startIdx)).Length;
                string prefix = string.Empty;
                string suffix = string.Empty;
                if (GetTextParts(leftChars, ref prefix, ref suffix))
                {
                    List<string> arr = FillCompletionList(prefix);
                    if (arr.Count > 0)
                    {
                        object[] values = arr.ToArray();
                        ShowIntelliSense(values);
                        InsertCurrentCompletion(startIdx, prefix, suffix);
                    }
                    else
                        AbortIntelliSense();
                }
                else
                    AbortIntelliSense();
            }
            catch (Exception ex)
            {
                tsControls.TraceEvent(TraceEventType.Error, 1, "Error during IntelliSence operation: {0}", ex);
            }
        }

        /// <summary>
        /// startIdx is an index into TextEditor.Text. The method looks back at most 200 characters
        /// for the last "[{" and fails if there is none or if a "}" follows it (the tag is already
        /// closed). For "x [{ab} [{c" with the caret at the end, the last "[{" is at 8 and no "}"
        /// follows, so the prefix is "[{c". The suffix is the text after the caret, up to the
        /// larger of the selection length and 200, cut off at the end of the text.
        /// </summary>
        private bool GetTextParts(int startIdx, ref string prefix, ref string suffix)
        {
            int selLen = TextEditor.Document.Selection.Length;
            int limit = Math.Max(0, startIdx - 200);
            string str = TextEditor.Text.Substring(limit, startIdx - limit);
            int suffixIdx = str.LastIndexOf("[{");
            if (suffixIdx < 0 || startIdx - suffixIdx < 2)
                return false;
            if (str.IndexOf("}", suffixIdx) >= 0)
                return false;

            suffix = TextEditor.Text.Substring(startIdx
                , Math.Min(Math.Max(selLen, 200), TextEditor.Text.Length - startIdx));
            prefix = str.Substring(suffixIdx);

            return true;
        }

        /// <summary>
        /// Keeps the current choice across a new query: the candidate string chosen before is
        /// looked up in the new sorted array, and the index falls back to 0 when it is absent (also
        /// after an abort, when the old entry is null). Display strings drop two characters at each
        /// end, so "[{Customer}]" shows as "Customer". Raw strings shorter than 4 characters are
        /// not listed.
        /// </summary>
        private System.Collections.Generic.List<string> FillCompletionList(string prefix)
        {
            string currentCompletion = ""; ;
            if (m_Completions.Length > m_CompletionNum)
                currentCompletion = m_Completions[m_CompletionNum];

            //clear matches array
            Array.Clear(m_Completions, 0, m_Completions.Length);
            m_Completions = ispc.AutoComplete(prefix);

            Array.Sort(m_Completions);
            m_CompletionNum = Array.IndexOf(m_Completions, currentCompletion);
            if (m_CompletionNum < 0)
                m_CompletionNum = 0;

            List<string> list = new System.Collections.Generic.List<string>();
            string item = null;
            foreach (string str in m_Completions)
            {
                item = str;
                item = item.Substring(2);
                if (item.Length >= 2)
                    list.Add(item.Substring(0, item.Length - 2));
            }
            list.Sort();

            return list;
        }

        /// <summary>
        /// Decides how much text after the caret to overwrite. If a "}]" follows with no "[{"
        /// before it, the text through that closer is replaced, so the rest of an existing tag is
        /// not duplicated. For the suffix "tomer}] FROM" that is 5 + 2 = 7 characters; for " [{x}]"
        /// nothing is replaced. The inserted remainder is then selected, so a non-matching
        /// keystroke replaces it and Tab or Enter keeps it.
        /// </summary>
        private void InsertCurrentCompletion(int startIdx, string prefix, string suffix)
        {
            int suffixLen = suffix.IndexOf("}]");
            if (suffixLen < 0)
                suffixLen = 0;
            else
            {
                int nextPrefixIdx = suffix.IndexOf("[{");
                if (nextPrefixIdx >= 0 && nextPrefixIdx < suffixLen)
                    suffixLen = 0;
                else
                    suffixLen += 2;
            }

            // When the typed prefix differs from the start of the chosen candidate, the typed
            // characters before the caret are overwritten with the start of m_Completions[0].
            if (prefix != m_Completions[m_CompletionNum].Substring(0, prefix.Length))
                ReplaceText(startIdx - prefix.Length, prefix.Length, m_Completions[0].Substring(0, prefix.Length));

            ReplaceText(startIdx, suffixLen, m_Completions[m_CompletionNum].Substring(prefix.Length));
            SelectText(startIdx, m_Completions[m_CompletionNum].Substring(prefix.Length).Length);
        }

        /// <summary>
        /// The format arrives as a number; Convert.ToByte throws for values outside 0-255, and
        /// other values outside the enum leave the highlight service unchanged.
        /// </summary>
        protected override void OnEditPropertyChanged(ref BusinessItem EditItem
                                                                , string Name
                                                                , object NewValue)
        {
            base.OnEditPropertyChanged(ref EditItem, Name, NewValue);
            switch (Name)
            {
                case "TextFormat":
                    TextFormat = (FormatType)Convert.ToByte(NewValue);
                    break;
            }
        }

        /// <summary>
        /// Publishes the format under "TextFormat", the same name OnEditPropertyChanged reacts to.
        /// </summary>
        protected override void OnFillEditProperties(ref BusinessItem EditItem)
        {
            base.OnFillEditProperties(ref EditItem);
            EditItem.Properties["TextFormat"].Value = m_TextFormat;
        }

        /// <summary>
        /// Older layouts, with m_Version 3 or lower, have no format byte and keep the current
        /// format. The byte follows the base data, matching the write order.
        /// </summary>
        protected override void OnSetLayoutStream(ref BinaryReader Reader)
        {
            base.OnSetLayoutStream(ref Reader);
            if (m_Version > 3)
                TextFormat = (FormatType)Reader.ReadByte();
        }

        /// <summary>
        /// The literal 4 is written as a 4-byte int ahead of the base data, and the format byte
        /// follows the base data. OnSetLayoutStream reads that byte only when m_Version is above 3.
        /// </summary>
        protected override void OnGetLayoutStream(ref BinaryWriter Writer)
        {
            Writer.Write(4);
            base.OnGetLayoutStream(ref Writer);
            Writer.Write((byte)TextFormat);
        }

        public void GoToLine(int line)
        {
            if (line > 0 
                && ((ICollection)TextEditor.Document.Paragraphs).Count >= line)
            {
                TextEditor.Document.CaretPosition = TextEditor.Document.Paragraphs[line - 1].Range.Start;
                TextEditor.ScrollToCaret();
            }
        }

        #endregion

        #endregion

        #region syntax editor highlight services 

        /// <summary>
        /// Base for the services installed through ISyntaxHighlightService. Execute does nothing
        /// here, and ForceExecute always runs the subclass's Execute.
        /// </summary>
        public abstract class SyntaxEditorHighlightService: ISyntaxHighlightService
        {
            protected RichEditControl m_SyntaxEditor;

            public SyntaxEditorHighlightService(RichEditControl syntaxEditor)
            {
                m_SyntaxEditor = syntaxEditor;
            }

            public virtual void Execute()
            {
            }

            public virtual void ForceExecute()
            {
                Execute();
            }
        }

        public class SqlSyntaxHighlightService : SyntaxEditorHighlightService
        {
            #region members
            /// <summary>
            /// Matched as whole words and case-sensitively, so "select" in lower case is not
            /// colored. "ORDER BY" is searched as a two-word phrase.
            /// </summary>
            private string[] m_Keywords = { "AND", "AS", "BETWEEN", "ORDER BY", "CASE", "COALESCE",
                                              "DISTINCT", "ELSE", "END", "EXISTS", "FROM", "IN",
                                              "IS", "JOIN", "LEFT", "LIKE", "NOT", "NULL", "ON", "OR",
                                              "RIGHT", "SELECT", "THEN", "TOP", "UNION", "WHEN",
                                              "WHERE", "WITH"};
            private string[] m_Numbers = { "1", "2", "3", "4", "5", "6", "7", "8", "9", "0" };
            private string[] m_Operators = { "=", "+", "-", "*", "/", "|", ":", ";", ".", ",", "!", "(", ")", "{", "}" };

            /// <summary>
            /// Applied to every stretch not covered by a string, tag or keyword token.
            /// </summary>
            private SyntaxHighlightProperties m_TextProperties = new SyntaxHighlightProperties()
                                                                            { ForeColor = Color.Teal };
            private SyntaxHighlightProperties m_KeywordProperties = new SyntaxHighlightProperties()
                                                                            { ForeColor = Color.Blue };
            private SyntaxHighlightProperties m_StringProperties = new SyntaxHighlightProperties()
                                                                            { ForeColor = Color.Red };
            private SyntaxHighlightProperties m_OperatorsProperties = new SyntaxHighlightProperties()
                                                                            { ForeColor = Color.Black };
            private SyntaxHighlightProperties m_NumbersProperties = new SyntaxHighlightProperties()
                                                                            { ForeColor = Color.Gray };
            private SyntaxHighlightProperties m_StatementsProperties = new SyntaxHighlightProperties()
                                                                            { ForeColor = Color.Maroon };
            #endregion


            public SqlSyntaxHighlightService(RichEditControl syntaxEditor)
                : base(syntaxEditor)
            {
            }

            #region internal function

            /// <summary>
            /// Order sets precedence: quoted strings first, then "[{...}]" tags, then keywords. A
            /// match lying wholly inside an earlier token is skipped, so a keyword inside a quoted
            /// string keeps the string color. The non-greedy patterns do not cross line breaks, so
            /// "'a' + 'b'" gives two separate string tokens.
            /// </summary>
            private void HighlightSqlTokens()
            {
                List<SyntaxHighlightToken> tokens = new List<SyntaxHighlightToken>();

                DocumentRange[] ranges = null;

                ranges = m_SyntaxEditor.Document.FindAll(new Regex("'(.*?)'"));
                for (int i = 0; i < ranges.Length; ++i)
                    if (!IsRangeInTokens(ranges[i], tokens))
                        tokens.Add(new SyntaxHighlightToken(ranges[i].Start.ToInt(), ranges[i].Length, m_StringProperties));

                ranges = m_SyntaxEditor.Document.FindAll(new Regex(@"\[\{(.*?)\}\]"));
                for (int i = 0; i < ranges.Length; ++i)
                    if (!IsRangeInTokens(ranges[i], tokens))
                        tokens.Add(new SyntaxHighlightToken(ranges[i].Start.ToInt(), ranges[i].Length, m_StatementsProperties));

                for (int i = 0; i < m_Keywords.Length; ++i)
                {
                    ranges = m_SyntaxEditor.Document.FindAll(m_Keywords[i]
                                                          , SearchOptions.WholeWord
                                                          | SearchOptions.MatchCase);

                    for (int j = 0; j < ranges.Length; ++j)
                        if (!IsRangeInTokens(ranges[j], tokens))
                            tokens.Add(new SyntaxHighlightToken(ranges[j].Start.ToInt(), ranges[j].Length, m_KeywordProperties));
                }
                
                // AddTextTokens requires tokens sorted by start, since it fills the gaps between
                // neighbors.
                tokens.Sort(new SyntaxHighlightTokenComparer());
                
                AddTextTokens(tokens, m_TextProperties);
                m_SyntaxEditor.Document.ApplySyntaxHighlight(tokens);
            }

            /// <summary>
            /// Interleaves gap tokens. For tokens 5-8 and 10-12 in a 15-position document, it
            /// inserts 0-5, then 8-10 at index 2, then appends 12-15, giving five contiguous
            /// tokens. Adjacent tokens produce zero-length gaps. With no tokens, one token covers
            /// the whole document.
            /// </summary>
            void AddTextTokens(List<SyntaxHighlightToken> tokens,
                               SyntaxHighlightProperties properties)
            {
                int count = tokens.Count;
                if (count == 0)
                    tokens.Add(new SyntaxHighlightToken(0, m_SyntaxEditor.Document.Range.End.ToInt(), properties));
                else
                {
                    tokens.Insert(0, new SyntaxHighlightToken(0, tokens[0].Start, properties));
                    for (int i = 1; i < count; ++i)
                        tokens.Insert(i * 2, new SyntaxHighlightToken(tokens[i * 2 - 1].End, tokens[i * 2].Start - tokens[i * 2 - 1].End, properties));
                    tokens.Add(new SyntaxHighlightToken(tokens[count * 2 - 1].End, m_SyntaxEditor.Document.Range.End.ToInt() - tokens[count * 2 - 1].End, properties));
                }
            }

            /// <summary>
            /// Counts only full containment; a range that only partly overlaps a token is not
            /// reported.
            /// </summary>
            bool IsRangeInTokens(DocumentRange range, List<SyntaxHighlightToken> tokens)
            {
                for (int i = 0; i < tokens.Count; ++i)
                {
                    if (range.Start.ToInt() >= tokens[i].Start &&
                        range.End.ToInt() <= tokens[i].End)
                        return true;
                }

                return false;
            }

            public override void Execute()
            {
                HighlightSqlTokens();
            }
            #endregion 
            #region internal classes

            /// <summary>
            /// Orders by start position; subtraction cannot overflow for non-negative document
            /// positions.
            /// </summary>
            class SyntaxHighlightTokenComparer : IComparer<SyntaxHighlightToken>
            {
                public int Compare(SyntaxHighlightToken x, SyntaxHighlightToken y)
                {
                    return x.Start - y.Start;
                }
            }

            #endregion

        }

        /// <summary>
        /// Only Xml and Vb get a parser language; Text and Sql map to None, and Execute then colors
        /// nothing.
        /// </summary>
        public class StandartSyntaxHighlightService : SyntaxEditorHighlightService
        {
            private ParserLanguageID m_LangID;

            public StandartSyntaxHighlightService(RichEditControl syntaxEditor, FormatType formatType)
                : base(syntaxEditor)
            {
                switch (formatType)
                {
                    case FormatType.Xml:
                        m_LangID = ParserLanguageID.Xml;
                        break;
                    case FormatType.Vb:
                        m_LangID = ParserLanguageID.Basic;
                        break;
                    default:
                        m_LangID = ParserLanguageID.None;
                        break;
                }
            }

            #region internal function

            /// <summary>
            /// Builds all tokens first and applies them in one call inside a character update over
            /// the whole document.
            /// </summary>
            void HighlightSyntax(TokenCollection tokens)
            {
                if (tokens == null || tokens.Count == 0)
                    return;

                Document document = m_SyntaxEditor.Document;
                CharacterProperties cp = document.BeginUpdateCharacters(m_SyntaxEditor.Document.Range);
                List<SyntaxHighlightToken> sTokens = new List<SyntaxHighlightToken>(tokens.Count);

                foreach (Token token in tokens)
                    HighlightCategorizedToken((CategorizedToken)token, sTokens);

                document.ApplySyntaxHighlight(sTokens);
                document.EndUpdateCharacters(cp);
            }

            /// <summary>
            /// Token categories not listed here get no highlight token and keep the default
            /// formatting.
            /// </summary>
            void HighlightCategorizedToken(CategorizedToken token, List<SyntaxHighlightToken> syntaxTokens)
            {
                Color backColor = m_SyntaxEditor.ActiveView.BackColor;
                TokenCategory category = token.Category;

                switch (token.Category)
                {
                    case TokenCategory.Comment:
                    case TokenCategory.XmlComment:
                    case TokenCategory.HtmlEntity:
                        {
                            syntaxTokens.Add(this.SetTokenColor(token, Color.Green, backColor));
                            break;
                        }
                    case TokenCategory.Keyword:
                    case TokenCategory.PreprocessorKeyword:
                        {
                            syntaxTokens.Add(this.SetTokenColor(token, Color.Blue, backColor));
                            break;
                        }
                    case TokenCategory.String:
                        {
                            syntaxTokens.Add(this.SetTokenColor(token, Color.DarkRed, backColor));
                            break;
                        }
                    case TokenCategory.Text:
                        {
                            syntaxTokens.Add(this.SetTokenColor(token, Color.Black, backColor));
                            break;
                        }
                    case TokenCategory.HtmlOperator:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.Red, backColor));
                        break;
                    case TokenCategory.HtmlServerSideScript:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.Blue, backColor));
                        break;
                    case TokenCategory.HtmlAttributeValue:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.DarkRed, backColor));
                        break;
                    case TokenCategory.Number:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.Black, backColor));
                        break;
                    case TokenCategory.HtmlTagDelimiter:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.Blue, backColor));
                        break;
                    case TokenCategory.Operator:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.Black, backColor));
                        break;
                    case TokenCategory.Identifier:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.Black, backColor));
                        break;
                    case TokenCategory.HtmlComment:
                        syntaxTokens.Add(this.SetTokenColor(token, Color.Red, backColor));
                        break;
                }
            }


            SyntaxHighlightToken SetTokenColor(Token token, Color foreColor, Color backColor)
            {
                if (m_SyntaxEditor.Document.Paragraphs.Count < token.Range.Start.Line)
                    return null;

                int paragraphStart = DevExpress.XtraRichEdit.API.Native.DocumentHelper.GetParagraphStart(m_SyntaxEditor.Document.Paragraphs[token.Range.Start.Line - 1]);
                int start = paragraphStart + token.Range.Start.Offset - 1;

                if (token.Range.End.Line != token.Range.Start.Line)
                    paragraphStart = DevExpress.XtraRichEdit.API.Native.DocumentHelper.GetParagraphStart(m_SyntaxEditor.Document.Paragraphs[token.Range.End.Line - 1]);

                int end = paragraphStart + token.Range.End.Offset - 1;

                SyntaxHighlightProperties sp = new SyntaxHighlightProperties();
                sp.ForeColor = foreColor;

                return new SyntaxHighlightToken(start, end - start, sp);
            }
            #endregion 

            /// <summary>
            /// The whole text is tokenized again on every run.
            /// </summary>
            public override void Execute()
            {
                if (m_LangID == ParserLanguageID.None)
                    return;

                ITokenCategoryHelper helper = TokenCategoryHelperFactory.CreateHelper(m_LangID);
                if (helper != null)
                {
                    TokenCollection tokens = helper.GetTokens(m_SyntaxEditor.Text);
                    HighlightSyntax(tokens);
                }
            }
        }
        #endregion
    }
    #endregion
}
