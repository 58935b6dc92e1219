/*
 * Shows the HTML content of a business property in one of three modes: a rich-text editor, a
 * read-only HTML viewer, or a raw HTML source editor with a viewer preview. LoadContent reads the
 * property, moves embedded images out into files, picks a mode on first load from ReadOnly and a
 * marker comment in the stored text, and feeds the content to the editor or the viewer.
 * UpdateProperty writes the editor content back, either as exported HTML whose images are inlined
 * or handed to the business item as a dictionary, or as raw source text prefixed with the marker.
 * SetControlMode creates the editor and viewer lazily and then rebuilds shortcuts, commands,
 * context menu and toolbar, all of which branch on m_ControlMode, so that field is set before any
 * of them run. m_InSetProperty keeps the write-back from triggering a reload through
 * OnPropertyChanged.
 */
using System;
using System.IO;
using System.Text;
using System.Diagnostics;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Drawing;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Controls.TextEditor;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.BusinessObjects;
using DevExpress.Utils;
using DevExpress.Utils.Commands;
using DevExpress.Utils.Drawing;
using DevExpress.Utils.Menu;
using DevExpress.XtraEditors;
using DevExpress.XtraNavBar;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraSpellChecker;
using DevExpress.XtraTreeList;
using DevExpress.XtraSpellChecker.Native;
using DevExpress.XtraTreeList.Nodes;
using DevExpress.XtraRichEdit.Export;
using DevExpress.XtraRichEdit.Export.Html;
using DevExpress.XtraRichEdit.Commands;

using BW2Controls = OblaTec.BW2Browser.Controls;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using TextEditorCommands = Nortavex.Controls.TextEditor.TextEditorCommands;

namespace Nortavex.Controls {
    #region HTMLTextEditorControl

	/// <summary>
	/// Container control the editor or viewer depending on given parameters
	/// </summary>
    [System.ComponentModel.DesignerCategory("HTMLControls")]
    public class HTMLTextEditorControl : TextEditorControl, IPropertyControl, ICaptionControl, IHTMLViewerWrapper
    {
		/// <summary>
        /// The constant SourceEditorMark
        /// </summary>
		private const string SourceEditorMark = "<!--source_edit-->";

        /// <summary>
        /// When true, LoadHtmlDocument writes the viewer page to a temporary index.html even if the
        /// caller says the content has no images.
        /// </summary>
        private readonly bool AlwaysLoadHtmlToViewerViaTemporaryFiles;

        /// <summary>
        /// Image temp files folder nanme
        /// </summary>
        public const string IMAGE_TEMP_FILES_FOLDER_NAME = "Temp_files";

        #region Fields

        /// <summary>
        /// The viewer used in Viewer mode and as the preview in SourceEditor mode.
        /// InitHtmlViewerControl creates it only when one of those modes is first entered, so it
        /// stays null for a control that has only been in Editor mode; CopyCommand and OnDispose
        /// check for that.
        /// </summary>
        private HTMLViewerBase m_HtmlViewer;

		/// <summary>
		/// Stays None until LoadContent picks a mode on the first load. OnReadOnlyChanged ignores
		/// changes while it is None, and the shortcut, command, context menu and toolbar setup all
		/// switch on this value.
		/// </summary>
		private ControlMode m_ControlMode;

        /// <summary>
        /// The last value given to Modified. OnTextEditorDocumentLoaded applies it to the editor
        /// once after a document load and then sets it back to null; null means nothing is waiting
        /// to be applied.
        /// </summary>
        private bool? m_DelayedModified = null;

		/// <summary>
		/// Which inner control is showing. In SourceEditor mode it flips between Editor (the source
		/// text) and Viewer (the preview) without the mode changing, and the toolbar picks its View
		/// or Source button from it.
		/// </summary>
		private CurrentView m_CurrentView;

		/// <summary>
		/// True while setting the property
		/// IMPORTANT!: used for prevent recursive calling SetProperty->OnPropertyChanged->SetProperty...
		/// </summary>
		private bool m_InSetProperty;

		/// <summary>
		/// Undo and redo state last written to the toolbar. OnContentChanged compares the new state
		/// with it, so the toolbar is only touched when the state differs.
		/// </summary>
		private UndoCommandButtons m_UndoCommandButtons;

		/// <summary>
		/// Cut, copy and paste state last written to the toolbar by OnSelectionChanged.
		/// </summary>
		private CopyPasteButtons m_CopyPasteButtons;

		/// <summary>
		/// Bold, italic and underline state last written to the toolbar by OnSelectionChanged.
		/// </summary>
		private FontPropertyButtons m_FontPropertyButtons;

		/// <summary>
		/// Hyperlink insert and edit/delete state last written to the toolbar by
		/// OnSelectionChanged.
		/// </summary>
		private HyperlinkButtons m_HyperlinkButtons;

		/// <summary>
		/// Index of a toolbar cell that OnConfigureToolBar clears and hides. With -1, the value set
		/// here, that step is skipped.
		/// </summary>
		private int m_formatCell = -1;
		/// <summary>
		/// Starts true, so the first DisableEditorShortcuts call does remove the formatting key
		/// bindings, while EnableEditorShortcuts does nothing until they have been removed once.
		/// Each method only acts when this flag says the state is about to change.
		/// </summary>
		private bool m_EditorShortcutsEnabled = true;
        #endregion

        #region Public structures

        /// <summary>
		/// Specified modes
		/// </summary>
		public enum ControlMode
		{
			/// <summary>
			/// Indicates that the control mode is not defined
			/// </summary>
			None = 0,
			/// <summary>
			/// Indicates that the control mode is Viewer
			/// </summary>
			Viewer,
			/// <summary>
			/// Indicates that the control mode is Editor
			/// </summary>
			Editor,
			/// <summary>
			/// Indicates that the control mode is Source Editor
			/// </summary>
			SourceEditor
		}

		/// <summary>
		/// Available current view
		/// </summary>
		public enum CurrentView
		{
			/// <summary>
			/// Indicates that the control none visible
			/// </summary>
			None = 0,
			/// <summary>
			/// Indicates that the control showed Viewer
			/// </summary>
			Viewer,
			/// <summary>
			/// Indicates that the control showed Editor
			/// </summary>
			Editor
		}

		/// <summary>
		/// Figure locations where insert a new html into editing text 
		/// </summary>
		public enum InsertPosition
		{
			/// <summary>
			/// Insert position at top
			/// </summary>
			Top = 0,
			/// <summary>
			/// Insert position at end
			/// </summary>
			End = 1,
			/// <summary>
			/// Insert position at current position
			/// </summary>
			Current = 2
		}
		#endregion

		#region Properties

		/// <summary>
		/// Get current mode
		/// </summary>
		public ControlMode Mode
		{
			get
			{
				return m_ControlMode;
			}
		}

        /// <summary>
        /// Indicates when value of modified property has setted. Need for deffered loading
        /// </summary>
        public override bool Modified
        {
            get
            {
               return base.Modified;
            }
            // Besides setting the base flag, the value is recorded in m_DelayedModified so that
            // OnTextEditorDocumentLoaded can apply it to the editor again after the next document
            // load.
            set
            {
                base.Modified = value;
                m_DelayedModified = value;
            }
        }

        #endregion
		#region Public functions

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="c"></param>
		public HTMLTextEditorControl(ControlContainer c) :
			base(c)
		{
			this.EditItemGUID = "3f2de2e7-e04c-4682-a87b-de42d4f22caa";
            // Register the event which notify when the rich content has been changed
            if (base.Container.BusinessItem is IRichContentItem item)
            {
                // The handler is attached only when the business item is an IRichContentItem, and
                // OnDispose detaches it under the same test. Through it the item can ask this
                // control to write its current content back on demand.
                item.PropertyNeedsData += Item_PropertyNeedsData;                
            }
        }
        /// <summary>
        /// Ctrl+P is taken here before the base handler and sent to PrintCommand. InitShortcuts
        /// also removes Ctrl+P from the rich editor's own key bindings.
        /// </summary>
        protected override void OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Control && e.KeyCode == Keys.P)
            {
                PrintCommand();
                return;
            }
            base.OnKeyDown(sender, e);
        }

        /// <summary>
        /// Initializes control
        /// </summary>
        protected override void InitControl()
		{
        }

		/// <summary>
		/// Initialize specified editor to edit text content
		/// </summary>
		private void InitTextEditorControl()
		{
			// InitShortcuts, InitCommands and InitContextMenu call into TextEditor, which this
			// class's InitRichEdit already uses right after base.InitRichEdit, so they come after
			// it.
			InitLocalization();
            ImportDefaultStyles();
            InitRichEdit();
			InitShortcuts();
			InitCommands();            
            InitContextMenu();
        }

        /// <summary>
        /// Initialize specified viewer to view html content
        /// </summary>
        private void InitHtmlViewerControl()
		{
			// The viewer receives this control and the business item. Anchoring it to all four
			// sides makes it stretch with the container.
			m_HtmlViewer = new HTMLViewerBase(this, base.Container.BusinessItem);
            m_HtmlViewer.BindDefaultHandlers();
			m_HtmlViewer.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            // InitTextEditorControl also calls InitContextMenu, so in SourceEditor mode, which
            // creates both inner controls, it runs twice.
            InitContextMenu();			
		}

		/// <summary>
		/// Initializes the rich editor
		/// </summary>
		protected override void InitRichEdit()
		{
			base.InitRichEdit();
			// BeginUpdate and EndUpdate batch the back colour and tooltip controller changes into
			// one update of the editor.
			TextEditor.BeginUpdate();
			// BW2ToHTMLConverter.PreConfigureRichEditStyle modifies the BackColor but this functions is used the RTF deserialize only. Need for PropertyGrid
			TextEditor.ActiveView.BackColor = Color.White;
            // Link's tooltip in Word editor doesn't showed up properly and has duplicated URL. Need to add the customizable ToolTipController
            TextEditor.ToolTipController = new Nortavex.Controls.TextEditor.DetailedToolTipController(base.Container.BusinessItem);
            TextEditor.EndUpdate();

            // This handler keeps the undo and redo toolbar buttons current. OnDispose detaches it
            // again.
            TextEditor.ContentChanged += OnContentChanged;
		}

        /// <summary>
		/// Localization initializing
		/// </summary>
		protected override void InitLocalization()
		{
			// Each entry below is added only when the key is not there yet, so a translation that
			// already exists is kept and the English text is only a fallback.
			base.InitLocalization();

			if (!m_Localization.ContainsKey("editHTML"))
			{
				m_Localization.Add("editHTML", "EditHTML");
			}

			if (!m_Localization.ContainsKey("exitEditHTML"))
			{
				m_Localization.Add("exitEditHTML", "ExitEditHTML");
			}

			if (!m_Localization.ContainsKey("view"))
			{
				m_Localization.Add("view", "View");
			}

			if (!m_Localization.ContainsKey("source"))
			{
				m_Localization.Add("source", "Source");
			}
		}


		/// <summary>
		/// Invoked and updates the AttachButton after selection change
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e">The arguments of selection change event</param>
		protected override void OnSelectionChanged(object sender, EventArgs e)
		{
			// Runs its own work only in Editor mode. It collects three flag sets (font state of
			// the selection or caret, clipboard commands, hyperlink commands) and rewrites the
			// toolbar only when one of them differs from the cached value. All of it sits in an
			// empty catch, so a toolbar or command lookup failure never leaves this handler.
			base.OnSelectionChanged(sender, e);

			if (m_ControlMode == ControlMode.Editor)
			{
				// Updates the buttons state
				try
				{
					FontPropertyButtons ButtonsState = 0;
					// Gets character properties depending on selection length
					CharacterProperties prop;
					// With a selection, its own character properties are read. A null Bold, Italic
					// or Underline value counts as off in the tests below.
					if (TextEditor.Document.Selection.Length > 0)
					{
						prop = TextEditor.Document.BeginUpdateCharacters(TextEditor.Document.Selection);
					}
					else
					{
                        //The below code can't 'Beging' only charachter, it need to be 'Beging' by range of document and then we can remove the range of charachters insted of range of original doc
                        DocumentRange originalDocumentRange = TextEditor.Document.Selection;
                        // With no selection, a one-character range starting at the caret is
                        // selected for a moment so BeginUpdateCharacters has a range to read; the
                        // original selection is put back right after. For example, a caret at 10
                        // reads the range 10 to 11.
                        TextEditor.Document.Selection = TextEditor.Document.CreateRange(TextEditor.Document.CaretPosition.ToInt(), 1);
                        prop = TextEditor.Document.BeginUpdateCharacters(TextEditor.Document.Selection);
                        TextEditor.Document.Selection = originalDocumentRange;
                    }

					// Determines button state
					if ((prop.Bold != null) && ((bool)prop.Bold))
					{
						ButtonsState |= FontPropertyButtons.Bold;
					}
					if ((prop.Italic != null) && ((bool)prop.Italic))
					{
						ButtonsState |= FontPropertyButtons.Italic;
					}
					if ((prop.Underline != null) && (prop.Underline != UnderlineType.None))
					{
						ButtonsState |= FontPropertyButtons.Underline;
					}

					// Getting the character properties
                    //The below code can't 'End' only charachter, it need to be 'End' by range of document to match code above
                    TextEditor.Document.EndUpdateCharacters(prop);

					// Configures the ClipBoard buttons state
					CopyPasteButtons clipboardState = 0;
					if (m_CommandManager.GetCommand("cut").Command.CanExecute() == true)
					{
						clipboardState |= CopyPasteButtons.Cut;
					}
					if (m_CommandManager.GetCommand("copy").Command.CanExecute() == true)
					{
						clipboardState |= CopyPasteButtons.Copy;
					}
					// Paste now depends only on clipboard contents
					clipboardState |= CopyPasteButtons.Paste;

					// Updates the hyperlink menu item
					HyperlinkButtons hyperlinkState = 0;
					// HyperlinksActive is set true only by SetControlMode in Editor mode. When it
					// is false both hyperlink flags stay clear and the three hyperlink buttons are
					// disabled.
					if (HyperlinksActive == true)
					{
						if (m_CommandManager.GetCommand("insertHyperlink").Command.CanExecute() == true)
						{
							hyperlinkState |= HyperlinkButtons.Insert;
						}
						if (m_CommandManager.GetCommand("editHyperlink").Command.CanExecute() == true)
						{
							// The single EditDelete flag enables both the edit and the delete
							// hyperlink buttons, and only editHyperlink's CanExecute decides it.
							hyperlinkState |= HyperlinkButtons.EditDelete;
						}
					}

					// Moving the caret inside text with the same formatting gives the same three
					// flag sets, so nothing below runs and the toolbar is not refreshed.
					if (clipboardState != m_CopyPasteButtons
						|| ButtonsState != m_FontPropertyButtons
						|| hyperlinkState != m_HyperlinkButtons)
					{
						// Updates menu items
						m_CopyPasteButtons = clipboardState;
						m_FontPropertyButtons = ButtonsState;
						m_HyperlinkButtons = hyperlinkState;

						// Buttons are looked up by key in toolbar cell 0. Every position is
						// checked against the children array before use, so a key that is not on
						// the toolbar (negative position) is simply skipped.
						MenuItem[] ChildrenList = ToolBar.get_Cell(0).GetChildren();
						int pos = ToolBar.get_Cell(0).FindPosition("bold");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							// The button is checked only when the bitwise AND with its flag is
							// non-zero. For example, a state of Bold|Underline (5) checks bold and
							// underline and unchecks italic.
							ChildrenList[pos].Checked = ((int)ButtonsState & (int)FontPropertyButtons.Bold) > 0;
						}
						pos = ToolBar.get_Cell(0).FindPosition("italic");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Checked = ((int)ButtonsState & (int)FontPropertyButtons.Italic) > 0;
						}
						pos = ToolBar.get_Cell(0).FindPosition("underline");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Checked = ((int)ButtonsState & (int)FontPropertyButtons.Underline) > 0;
						}

						// Config enabling
						pos = ToolBar.get_Cell(0).FindPosition("cut");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = ((int)clipboardState & (int)CopyPasteButtons.Cut) > 0;
						}
						pos = ToolBar.get_Cell(0).FindPosition("copy");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = ((int)clipboardState & (int)CopyPasteButtons.Copy) > 0;
						}
						pos = ToolBar.get_Cell(0).FindPosition("paste");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = ((int)clipboardState & (int)CopyPasteButtons.Paste) > 0;
						}

						// Hyperlinks
						pos = ToolBar.get_Cell(0).FindPosition("insertHyperlink");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = ((int)hyperlinkState & (int)HyperlinkButtons.Insert) > 0;
						}
						pos = ToolBar.get_Cell(0).FindPosition("editHyperlink");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = ((int)hyperlinkState & (int)HyperlinkButtons.EditDelete) > 0;
						}
						pos = ToolBar.get_Cell(0).FindPosition("deleteHyperlink");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = ((int)hyperlinkState & (int)HyperlinkButtons.EditDelete) > 0;
						}

						// Refresh
						ToolBar.RefreshData();
					}
				}
				catch
				{
				}
            }
		}

		/// <summary>
		/// Event handler for changes content 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e">The arguments for change content event</param>
		private void OnContentChanged(object sender, EventArgs e)
		{
			// Only in Editor mode. It reads whether undo and redo can run and updates the two
			// buttons only when that pair differs from m_UndoCommandButtons.
			if (m_ControlMode == ControlMode.Editor)
			{
				// Updates the buttons state
				UndoCommandButtons buttonsState = 0;
                    
				if (m_CommandManager.GetCommand("undo").Command.CanExecute() == true)
				{
					buttonsState |= UndoCommandButtons.Undo;
				}
				if (m_CommandManager.GetCommand("redo").Command.CanExecute() == true)
				{
					buttonsState |= UndoCommandButtons.Redo;
				}

				if (buttonsState != m_UndoCommandButtons)
				{
					// A toolbar failure is swallowed, but the cache above has already been
					// updated, so the same state will not be written again until it changes.
					try
					{
						// sets new state of buttons
						m_UndoCommandButtons = buttonsState;

						// update toolbar buttons state
						MenuItem[] ChildrenList = ToolBar.get_Cell(0).GetChildren();
						int pos = ToolBar.get_Cell(0).FindPosition("undo");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = (buttonsState & UndoCommandButtons.Undo) > 0;
						}
						pos = ToolBar.get_Cell(0).FindPosition("redo");
						if (pos >= 0 && pos < ChildrenList.Length)
						{
							ChildrenList[pos].Enabled = (buttonsState & UndoCommandButtons.Redo) > 0;
						}

						ToolBar.RefreshData();
					}
					catch
					{
					}
				}                
            }            
		}
        #region Dispose
        /// <summary>
        /// Releases in turn the tooltip controller made in InitRichEdit, the PropertyNeedsData
        /// handler from the constructor, the viewer, and the ContentChanged handler, then lets the
        /// base class clean up.
        /// </summary>
        protected override void OnDispose()
        {
            // TextEditor is null when the control was never in Editor or SourceEditor mode, for
            // example a control that only ever showed the viewer.
            if (TextEditor != null && TextEditor.ToolTipController != null)
            {
                // Link's tooltip in Word editor doesn't showed up properly and has duplicated URL. Need to add the customizable ToolTipController            
                TextEditor.ToolTipController.Dispose();
                // The property is cleared after disposing so the editor no longer holds the
                // disposed controller.
                TextEditor.ToolTipController = null;
            }

            if (base.Container.BusinessItem is IRichContentItem item)
            {
                item.PropertyNeedsData -= Item_PropertyNeedsData;
            }
            
            // Disposing of the viewer object
            if (m_HtmlViewer != null)
            {
                m_HtmlViewer.Dispose();
            }
            if (m_TextEditor != null)
            {
                m_TextEditor.ContentChanged -= OnContentChanged;
            }
            base.OnDispose();
        }

        /// <summary>
        /// Called after read only property changed of the rich edit
        /// </summary>
        protected override void OnReadOnlyChanged()
        {
            // None means no content has been loaded yet; LoadContent will choose the mode from
            // ReadOnly itself.
            if (m_ControlMode == ControlMode.None)
                return;

            // Sets control mode due to read only property
            bool AllowReload = false;
            // Becoming read-only moves Editor or SourceEditor to Viewer. Becoming writable moves
            // only Viewer to Editor, never to SourceEditor. The content is reloaded from the
            // property only when the mode really changed, because the new inner control is empty.
            if (ReadOnly)
            {
                if (m_ControlMode != ControlMode.Viewer)
                {
                    SetControlMode(ControlMode.Viewer);
                    AllowReload = true;
                }
            }
            else if (m_ControlMode == ControlMode.Viewer) // Changed from read only to enable
            {
                SetControlMode(ControlMode.Editor);
                AllowReload = true;
            }
            if (AllowReload)
            {
                LoadContent();
            }
        }
		#endregion


		/// <summary>
		/// Occurs just after property value has been changed
		/// </summary>
		/// <param name="sender">The source of the event</param>
		/// <param name="OldValue"></param>
		protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
		{
			// Changes made by this control's own UpdateProperty are skipped through
			// m_InSetProperty, so that writing the property does not reload it into the editor.
			// Any other change to the property reloads it.
			if (!m_InSetProperty)
			{
				tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Reloading html editor content has been triggered by OnProperyChange event");
				LoadContent();
			}
		}

		/// <summary>
		/// Setting a new control mode
		/// </summary>
		/// <param name="mode">The mode to set</param>
		private void SetControlMode(ControlMode mode)
		{
			// Does not load any content; callers such as LoadContent and SwitchControlMode do that
			// after the switch. m_ControlMode is set before the configure calls because each of
			// them branches on it.
			if (m_ControlMode == mode)
				return;

			m_ControlMode = mode;

			switch (mode)
			{
				case ControlMode.Editor:
					{
						m_CurrentView = CurrentView.Editor;
						// The editor is created the first time Editor or SourceEditor mode is
						// entered and reused after that.
						if (TextEditor == null)
						{
							InitTextEditorControl();
						}

						ConfigureShortcuts();
                        ConfigureCommands();
                        SetInnerControl(TextEditor);
						// Spell checking and hyperlink features are switched on only in this mode;
						// Viewer and SourceEditor switch them off.
						SpellCheckerActive = true;
						HyperlinksActive = true;

						if (m_HtmlViewer != null)
						{
							m_HtmlViewer.Hide();
						}
						TextEditor.Show();

						// Passing false skips the first-time branch of OnAppear that marks a new
						// item as modified.
						OnAppear(false);

						// The Viewer branch below has no toolbar or context menu step, so whatever
						// those showed before stays unless other code rebuilds them.
						if (ToolBar != null)
						{
							ToolBar.Visible = true;
							ConfigureContextMenu();
							ConfigureToolBar();
							ResizeControl();
						}
					}
					break;
				case ControlMode.Viewer:
					{
						m_CurrentView = CurrentView.Viewer;
						if (m_HtmlViewer == null)
						{
							InitHtmlViewerControl();
						}

						ConfigureShortcuts();
                        ConfigureCommands();
                        SetInnerControl(m_HtmlViewer);
						SpellCheckerActive = false;
						HyperlinksActive = false;

						if (TextEditor != null)
						{
							TextEditor.Hide();
						}
						m_HtmlViewer.Show();

						OnAppear(false);
					}
					break;
				// SourceEditor needs both inner controls: the editor holds the HTML source as
				// plain text, and the viewer is the preview that SwitchSourceEditorMode toggles
				// to. It starts on the source view.
				case ControlMode.SourceEditor:
					{
						m_CurrentView = CurrentView.Editor;
						// Initializing editor
						if (TextEditor == null)
						{
							InitTextEditorControl();
						}

						// Initializing viewer
						if (m_HtmlViewer == null)
						{
							InitHtmlViewerControl();
						}

						ConfigureShortcuts();
                        ConfigureCommands();
                        // Initializing control
                        SetInnerControl(TextEditor);
						TextEditor.Show();

						SpellCheckerActive = false;
						HyperlinksActive = false;

						OnAppear(false);

						if (ToolBar != null)
						{
							ToolBar.Visible = true;
							ConfigureContextMenu();
							ConfigureToolBar();
							ResizeControl();
						}
					}
					break;
			}
		}

        /// <summary>
        /// Changing control mode
        /// </summary>
        /// <param name="mode">The new mode to set</param>
        internal void SwitchControlMode(ControlMode mode)
		{
			// Converts the current content when the user moves between Editor and SourceEditor.
			// Only those two targets are accepted; any other mode throws an ArgumentException.
			if (m_ControlMode == mode)
				return;

			// Warns user that the internal formatting will be lost
			if (mode == ControlMode.Editor && m_ControlMode != ControlMode.None)
			{
				// Moving into Editor from a mode that is already set asks for confirmation, with
				// Yes as the default answer. No leaves the mode and the content as they are.
				if (base.Container.BusinessItem.Ask<IInteractive>(YesNoResult.Yes, "HtmlSourceFormattingCanBeLost", "Confirm", true, null, null)
					== YesNoResult.No)
				{
					return;
				}
			}

			// Setting latest mode
			SetControlMode(mode);

			// Importing new content to viewer or editor
			switch (mode)
			{
				case ControlMode.Editor:
					{
						// The HTML source that TextEditor holds as plain text is loaded back as a
						// formatted document; m_TempPath gets a trailing backslash, the same form
						// LoadContent uses when images exist.
						LoadHtmlDocument(TextEditor.Text, m_TempPath + "\\");
					}
					break;
				case ControlMode.SourceEditor:
					{
                        // The formatted document is exported to HTML and the result replaces the
                        // editor text, so the same editor now shows source. Items that require
                        // inline images get them embedded through InlineImagesUriProvider;
                        // otherwise the images are saved as files under m_TempPath.
                        HtmlDocumentExporterOptions options = TextEditor.Options.Export.Html;
                        
                        if (base.Container.BusinessItem is IRichContentItem item && item.RequiresInlineImages(m_PropName))
                        {
                            TextEditor.Text = TextEditor.Document.GetHtmlText(TextEditor.Document.Range, new InlineImagesUriProvider(), options);
                        }
                        else
                        {
                            TextEditor.Text = TextEditor.Document.GetHtmlText(TextEditor.Document.Range, new SaveImagesToFilesUriProvider(m_TempPath), options);
                        }
                    }
					break;
                default:
                    {
                        throw new ArgumentException(string.Format("Mode [{0}] is not supported in this context", mode));
                    }
                    
			}
			// Marks the control modified, so the converted content is written back on the next
			// update.
			this.Modified = true;
		}

		/// <summary>
		/// Changing mode between editor and source editor
		/// </summary>
		private void SwitchSourceEditorMode()
		{
			// Preserve modifier status, because modified may be changed while changing visibility of controls
			bool PreserveModified = this.Modified;

			// Toggles between the source text and the preview inside SourceEditor mode without
			// changing the mode. Going to the preview renders the current source text in the
			// viewer. Both directions rebuild the context menu and toolbar, because the toolbar
			// swaps its View and Source button.
			if (m_CurrentView == CurrentView.Viewer)
			{
				m_CurrentView = CurrentView.Editor;
				SetInnerControl(TextEditor);
				m_HtmlViewer.Hide();
				TextEditor.Show();

				OnAppear(false);

				ConfigureContextMenu();
				ConfigureToolBar();
				ResizeControl();
			}
			else
			{
				m_CurrentView = CurrentView.Viewer;
				SetInnerControl(m_HtmlViewer);
				TextEditor.Hide();
				m_HtmlViewer.Show();

				OnAppear(false);

				// IsPicturesExist on the source text picks whether the viewer loads through a
				// temporary file or straight from the string.
				LoadHtmlDocument(TextEditor.Text, FormattedTextConverter.IsPicturesExist(TextEditor.Text));

				ConfigureContextMenu();
				ConfigureToolBar();
				ResizeControl();
			}


			// Puts back the value saved at the start, since the switch itself may change the
			// modified state.
			this.Modified = PreserveModified;
		}

		/// <summary>
		/// Initialize shortcuts for rich editor
		/// </summary>
		protected override void InitShortcuts()
		{
			// Ctrl+P is removed from the rich editor so that it does not act on the key itself;
			// OnKeyDown sends Ctrl+P to PrintCommand.
			base.InitShortcuts();
			// Remove shortcuts
            TextEditor.RemoveShortcutKey(Keys.Control, Keys.P);
        }

		/// <summary>
		/// Configures shortcuts depending on control mode
		/// </summary>
		protected override void ConfigureShortcuts()
		{
			// Editor mode gets the formatting key bindings; SourceEditor and Viewer lose them, so
			// keys like Ctrl+B do not apply rich formatting while raw source is edited. With mode
			// None nothing changes.
			base.ConfigureShortcuts();

			// Bind the keys to commands due to work mode
			switch (m_ControlMode)
			{
				case ControlMode.Editor:
					EnableEditorShortcuts();
					break;
				case ControlMode.SourceEditor:
				case ControlMode.Viewer:
					DisableEditorShortcuts();
					break;
			}
		}
        /// <summary>
        /// Adds the formatting key bindings back. The list here and the one in
        /// DisableEditorShortcuts cover the same key combinations, so a key added to one must also
        /// be added to the other.
        /// </summary>
        private void EnableEditorShortcuts()
        {
            if (!m_EditorShortcutsEnabled)
            {
                m_EditorShortcutsEnabled = true;
                TextEditor.AssignShortcutKeyToCommand(Keys.Control | Keys.Alt, Keys.Subtract, RichEditCommandId.InsertEmDash);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Right, RichEditCommandId.IncrementParagraphOutlineLevel);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Oemcomma, RichEditCommandId.DecreaseFontSize);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.OemPeriod, RichEditCommandId.IncreaseFontSize);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Oemplus, RichEditCommandId.ToggleFontSuperscript);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Return, RichEditCommandId.InsertColumnBreak);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.D1, RichEditCommandId.SetSingleParagraphSpacing);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.D2, RichEditCommandId.SetDoubleParagraphSpacing);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.D5, RichEditCommandId.SetSesquialteralParagraphSpacing);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.Return, RichEditCommandId.InsertPageBreak);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.K, RichEditCommandId.ShowHyperlinkForm);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.OemCloseBrackets, RichEditCommandId.IncrementFontSize);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.OemOpenBrackets, RichEditCommandId.DecrementFontSize);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.Oemplus, RichEditCommandId.ToggleFontSuperscript);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.Space, RichEditCommandId.ClearFormatting);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.Subtract, RichEditCommandId.InsertEnDash);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift, Keys.Return, RichEditCommandId.InsertLineBreak);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift, Keys.Space, RichEditCommandId.InsertNonBreakingSpace);
                TextEditor.AssignShortcutKeyToCommand(Keys.Shift, Keys.Tab, RichEditCommandId.ShiftTabKey);
                TextEditor.AssignShortcutKeyToCommand(Keys.None, Keys.Tab, RichEditCommandId.TabKey);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.D, RichEditCommandId.ShowFontForm);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.B, RichEditCommandId.ToggleFontBold);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.I, RichEditCommandId.ToggleFontItalic);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.U, RichEditCommandId.ToggleFontUnderline);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.L, RichEditCommandId.ToggleParagraphAlignmentLeft);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.E, RichEditCommandId.ToggleParagraphAlignmentCenter);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.R, RichEditCommandId.ToggleParagraphAlignmentRight);
                TextEditor.AssignShortcutKeyToCommand(Keys.Control, Keys.J, RichEditCommandId.ToggleParagraphAlignmentJustify);
            }
        }
        
        /// <summary>
        /// Removes every binding that EnableEditorShortcuts assigns, including plain Tab and
        /// Shift+Tab.
        /// </summary>
        private void DisableEditorShortcuts()
        {
            if (m_EditorShortcutsEnabled)
            {
                m_EditorShortcutsEnabled = false;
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
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.D);
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.B);
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.I);
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.U);
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.L);
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.E);
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.R);
                TextEditor.RemoveShortcutKey(Keys.Control, Keys.J);
            }
        }
        /// <summary>
		/// Registers RichEdit commands depending on Control Mode
		/// </summary>
		protected override void ConfigureCommands()
		{
			// Editor mode gets the common commands plus the formatting and insertion commands;
			// SourceEditor and Viewer get only the common ones. The string keys given here are the
			// names that menus, the toolbar and the state updates look commands up by.
			base.ConfigureCommands();

			// Attaches editing commands
			switch (m_ControlMode)
			{
				// Complex functionality
				case ControlMode.Editor:
					CommonCommands();
					HtmlCommands();
					break;
				case ControlMode.SourceEditor:
				case ControlMode.Viewer:
					CommonCommands();
					break;
			}
		}

		/// <summary>
		/// Commands for rich editor and html-source editor
		/// </summary>
		private void CommonCommands()
		{
			// Editing commands
			try
			{
				// The same five commands are used in every mode. If one registration throws, the
				// error is logged and the rest of this group is not registered.
				m_CommandManager.CreateCommand(new UndoCommand(TextEditor), "undo", GetTranslation("undo"), "", "undo", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new RedoCommand(TextEditor), "redo", GetTranslation("redo"), "", "redo", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorCutSelectionCommand(TextEditor), "cut", GetTranslation("cut"), "", "cut", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorCopySelectionCommand(TextEditor), "copy", GetTranslation("copy"), "", "copy", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorPasteSelectionCommand(TextEditor), "paste", GetTranslation("paste"), "", "paste", Keys.None, Keys.None);
			}
			catch (Exception e)
			{
				tsTextEditors.Error(e, "Failed to initialize editor commands");
			}
		}

		/// <summary>
		/// Advanced commands for html-editor
		/// </summary>
		private void HtmlCommands()
		{
			// Editing commands
			try
			{
				// Each command gets a key, a translated caption and a picture name, with no
				// shortcut keys; formatting keys go through the editor bindings instead.
				m_CommandManager.CreateCommand(new IncrementIndentCommand(TextEditor), "incIndent", GetTranslation("incIndent"), "", "paragraph_indent", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new DecrementIndentCommand(TextEditor), "decIndent", GetTranslation("decIndent"), "", "paragraph_outdent", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ShowParagraphFormCommand(TextEditor), "paragraph", GetTranslation("paragraph"), "", "paragraph", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ShowFontFormCommand(TextEditor), "font", GetTranslation("font"), "", "font", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorChangeFontColorCommand(TextEditor), "fontColor", GetTranslation("fontColor"), "", "font_color", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorChangeFontBackColorCommand(TextEditor), "fontBackColor", GetTranslation("fontBackColor"), "", "back_color", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ToggleParagraphAlignmentLeftCommand(TextEditor), "leftAlign", GetTranslation("leftAlign"), "", "left", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ToggleParagraphAlignmentCenterCommand(TextEditor), "centerAlign", GetTranslation("centerAlign"), "", "center", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ToggleParagraphAlignmentRightCommand(TextEditor), "rightAlign", GetTranslation("rightAlign"), "", "right", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ToggleParagraphAlignmentJustifyCommand(TextEditor), "justifyAlign", GetTranslation("justifyAlign"), "", "align_full", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ToggleFontBoldCommand(TextEditor), "bold", GetTranslation("bold"), "", "font_bold", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ToggleFontItalicCommand(TextEditor), "italic", GetTranslation("italic"), "", "font_italic", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new ToggleFontUnderlineCommand(TextEditor), "underline", GetTranslation("underline"), "", "font_underline", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorBulletedNumberingListCommand(TextEditor, TextEditorCommands.TextEditorBulletedNumberingListCommand.ListType.Bullet), "bullets", GetTranslation("bullets"), "", "bullets", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorBulletedNumberingListCommand(TextEditor, TextEditorCommands.TextEditorBulletedNumberingListCommand.ListType.Number), "numbering", GetTranslation("numbering"), "", "paragraph_numbering", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorInsertImageCommand(TextEditor), "fromFile", GetTranslation("fromFile"), "", "picture", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorInsertImageFromDocMngCommand(TextEditor, this), "fromDocMng", GetTranslation("fromDocMng"), "", "picture", Keys.None, Keys.None);
				// Unlike the others, this command is built in full here and added with AddCommand,
				// and it is the only one given a key (F4).
				m_CommandManager.AddCommand(new TextEditorCommands.TextEditorInsertTextBlockCommand(this, "insertTextBlock", GetTranslation("insertTextBlock"), "", "autotext", Keys.F4, Keys.None, -1));
				// editHTML wraps this control rather than the editor, unlike the formatting
				// commands above.
				m_CommandManager.CreateCommand(new TextEditorCommands.HTMLTextEditorEditHTMLCommand(this), "editHTML", GetTranslation("editHTML"), "", ".html", Keys.None, Keys.None);

				// The hyperlink and anchor commands get both the editor and this control.
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorInsertHyperlinkCommand(TextEditor, this), "insertHyperlink", GetTranslation("insertHyperlink"), "", "GenHyperlinkAdd", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorDeleteHyperlinkCommand(TextEditor, this), "deleteHyperlink", GetTranslation("deleteHyperlink"), "", "GenHyperlinkRemove", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorEditHyperlinkCommand(TextEditor, this), "editHyperlink", GetTranslation("editHyperlink"), "", "GenHyperlinkEdit", Keys.None, Keys.None);

				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorAddAnchorCommand(TextEditor, this), "addAnchor", GetTranslation("addAnchor"), "", "GenAnchorAdd", Keys.None, Keys.None);
				m_CommandManager.CreateCommand(new TextEditorCommands.TextEditorDeleteAnchorCommand(TextEditor, this), "deleteAnchor", GetTranslation("deleteAnchor"), "", "GenAnchorRemove", Keys.None, Keys.None);
				
			}
			catch (Exception e)
			{
				tsTextEditors.Error(e, "Failed to initialize editor commands");
			}
		}

		/// <summary>
		/// Configures control specified context menu
		/// </summary>
		protected override void ConfigureContextMenu()
		{
			// After the base menu and the spell checker entries, Editor mode builds the full
			// formatting menu and SourceEditor only undo, redo and clipboard items; Viewer adds
			// nothing more here. ConfigureToolBarMenuItems(false) then adds the SourceEditor
			// toolbar items without clearing the ones just added, and the last call lets derived
			// classes extend the menu.
			base.ConfigureContextMenu();

			ConfigureSpellCheckerMenu();

			// Editor has complex configuring strategy
			switch (m_ControlMode)
			{
				case ControlMode.Editor:
					// Font
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("font"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("fontColor"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("fontBackColor"), OnContextMenuItemClick);

					// Bold, Italic
					// Works with selection length
					
                    CharacterProperties prop;

                    // Same selection or caret read as in OnSelectionChanged, here through the
                    // position overload. The check marks show the formatting at the moment the
                    // menu is built.
                    if (TextEditor.Document.Selection.Length > 0)
					{
						prop = TextEditor.Document.BeginUpdateCharacters(TextEditor.Document.Selection);
					}
					else
					{
                        prop = TextEditor.Document.BeginUpdateCharacters(TextEditor.Document.CaretPosition, 1);
                    }

                    MenuItem item = m_ContextMenuManager.AddCommandButton(m_CommandManager.GetCommand("bold"), OnContextMenuItemClick);
					item.Checked = (prop.Bold != null && (bool)prop.Bold);
					MenuItem italicItem = m_ContextMenuManager.AddCommandButton(m_CommandManager.GetCommand("italic"), OnContextMenuItemClick);
					italicItem.Checked = (prop.Italic != null && (bool)prop.Italic);
					MenuItem underlineItem = m_ContextMenuManager.AddCommandButton(m_CommandManager.GetCommand("underline"), OnContextMenuItemClick);
					underlineItem.Checked = (prop.Underline != null && prop.Underline != UnderlineType.None);
                    // Paired with the BeginUpdateCharacters call above on the same object.
                    TextEditor.Document.EndUpdateCharacters(prop);

					// Separator-----------------------------------------------

					m_ContextMenuManager.AddSeparator();

					// Textaling buttons
					string align;
					align = "";
					// The alignment submenu takes the icon of the current paragraph's alignment;
					// any alignment other than the four listed leaves it with an empty icon.
					switch (TextEditor.Document.Paragraphs.Get(TextEditor.Document.CaretPosition).Alignment)
					{
						case ParagraphAlignment.Center:
							align = m_CommandManager.GetCommand("centerAlign").PictureID;
							break;
						case ParagraphAlignment.Justify:
							align = m_CommandManager.GetCommand("justifyAlign").PictureID;
							break;
						case ParagraphAlignment.Left:
							align = m_CommandManager.GetCommand("leftAlign").PictureID;
							break;
						case ParagraphAlignment.Right:
							align = m_CommandManager.GetCommand("rightAlign").PictureID;
							break;
					}
					// The key "aligment" must keep this spelling, since OnConfigureToolBar looks
					// the submenu up by the same key.
					item = m_ContextMenuManager.AddMenuItem("aligment", m_Localization["aligment"], "", align);
					m_ContextMenuManager.AddCommandToMenuItem(item, m_CommandManager.GetCommand("justifyAlign"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommandToMenuItem(item, m_CommandManager.GetCommand("leftAlign"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommandToMenuItem(item, m_CommandManager.GetCommand("centerAlign"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommandToMenuItem(item, m_CommandManager.GetCommand("rightAlign"), OnContextMenuItemClick);

					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("incIndent"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("decIndent"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("paragraph"), OnContextMenuItemClick);

					// Separator-----------------------------------------------

					m_ContextMenuManager.AddSeparator();

					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("bullets"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("numbering"), OnContextMenuItemClick);

					// Separator-----------------------------------------------
					m_ContextMenuManager.AddSeparator();
					// The two image commands are grouped under one submenu, which the toolbar adds
					// as a single entry.
					item = m_ContextMenuManager.AddMenuItem("insertImage", m_Localization["insertImage"], "", "picture");
					m_ContextMenuManager.AddCommandToMenuItem(item, m_CommandManager.GetCommand("fromFile"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommandToMenuItem(item, m_CommandManager.GetCommand("fromDocMng"), OnContextMenuItemClick);

					// Separator-----------------------------------------------

					m_ContextMenuManager.AddSeparator();

					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("insertTextBlock"), OnContextMenuItemClick);

					// Separator-----------------------------------------------

					if (HyperlinksActive == true)
					{
						m_ContextMenuManager.AddSeparator();

						m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("insertHyperlink"), OnContextMenuItemClick);
						m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("editHyperlink"), OnContextMenuItemClick);
						m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("deleteHyperlink"), OnContextMenuItemClick);

						// Separator-----------------------------------------------

						m_ContextMenuManager.AddSeparator();

						m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("addAnchor"), OnContextMenuItemClick);
						m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("deleteAnchor"), OnContextMenuItemClick);
					}

					// Separator-----------------------------------------------

					m_ContextMenuManager.AddSeparator();
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("undo"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("redo"), OnContextMenuItemClick);

					// Separator-----------------------------------------------

					m_ContextMenuManager.AddSeparator();

					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("cut"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("copy"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("paste"), OnContextMenuItemClick);

					// Separator-----------------------------------------------

					ConfigureSpellCheckerLanguageMenu();

					// Separator-----------------------------------------------

					m_ContextMenuManager.AddSeparator();

					// editHTML is the last entry in Editor mode; its toolbar button is also added
					// last.
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("editHTML"), OnContextMenuItemClick);

					break;
				case ControlMode.SourceEditor:

					m_ContextMenuManager.AddSeparator();

					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("undo"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("redo"), OnContextMenuItemClick);

					m_ContextMenuManager.AddSeparator();

					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("cut"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("copy"), OnContextMenuItemClick);
					m_ContextMenuManager.AddCommand(m_CommandManager.GetCommand("paste"), OnContextMenuItemClick);

					break;
			}

			ConfigureToolBarMenuItems(false);

			// Customize context menu in implemented classes
			_OnConfigureContextMenu();
		}

        /// <summary>
        /// When the business item asks for data for this control's property, the editor content is
        /// written back through UpdateProperty, passing ExportInline so that UpdateProperty can
        /// export with inline CSS. Requests for other property names are ignored; the name compare
        /// is case-sensitive. UpdateProperty itself writes nothing unless Modified is set.
        /// </summary>
        private void Item_PropertyNeedsData(object sender, RichContentEventArgs e)
        {
            if (String.Compare(e.PropertyName, m_PropName) == 0)
            {
                UpdateProperty(new HTMLTextEditorParameter(e.ExportInline));
            }    
        }

        /// <summary>
		/// Configures ToolBar MenuItems references depending on ControlMode
		/// </summary>
		private void ConfigureToolBarMenuItems(bool clear = true)
		{
			// Clear menu items
			if (clear == true)
			{
				MenuItem.Clear(); // without sender specified
			}

			if (m_ControlMode == HTMLTextEditorControl.ControlMode.SourceEditor)
			{
				MenuItem.Add("ExitEditHtml", "ExitEditHtml", "backward", "");
				if (m_CurrentView == HTMLTextEditorControl.CurrentView.Viewer)
				{
					MenuItem.Add("Source", "Source", "edit", "");
				}
				else
				{
					MenuItem.Add("View", "View", "website", "");
				}
			}
		}

		/// <summary>
		/// Configures specified control's ToolBar
		/// </summary>
		/// <param name="tb">The toolbar to configure</param>
		protected override void OnConfigureToolBar(BW2Controls.ToolBar tb)
		{
			// The toolbar is rebuilt from scratch from the MenuItem entries that the context menu
			// setup registers, so ConfigureContextMenu has to run before this; SetControlMode and
			// SwitchSourceEditorMode both keep that order. In Viewer mode the toolbar is left
			// empty after the clear.
			tb.Clear(true);

			if (m_formatCell >= 0)
			{
				tb.get_Cell(m_formatCell).Clear();
				tb.get_Cell(m_formatCell).Visible = false;
			}

			if (m_ControlMode == HTMLTextEditorControl.ControlMode.SourceEditor)
			{
				tb.Add(MenuItem.get_Item("ExitEditHtml"), false);
				tb.AddSeparator();
				if (m_CurrentView == HTMLTextEditorControl.CurrentView.Viewer)
				{
					tb.Add(MenuItem.get_Item("Source"), false);
				}
				else
				{
					tb.Add(MenuItem.get_Item("View"), false);
				}
			}
			else if (m_ControlMode == HTMLTextEditorControl.ControlMode.Editor)
			{
				tb.Add(MenuItem.get_Item("font"), false);
				tb.Add(MenuItem.get_Item("fontColor"), false);
				tb.Add(MenuItem.get_Item("fontBackColor"), false);
				tb.Add(MenuItem.get_Item("bold"), false);
				tb.Add(MenuItem.get_Item("italic"), false);
				tb.Add(MenuItem.get_Item("underline"), false);
                tb.AddSeparator();
				// The alignment submenu is flattened: each child command becomes its own toolbar
				// button.
				if (MenuItem.get_Item("aligment") != null)
				{
					foreach (OblaTec.BW2Browser.Tools.MenuItem child in MenuItem.get_Item("aligment").GetChildren())
					{
						tb.Add(child, false);
					}
				}
				tb.Add(MenuItem.get_Item("incIndent"), false);
				tb.Add(MenuItem.get_Item("decIndent"), false);
				tb.Add(MenuItem.get_Item("paragraph"), false);
                tb.AddSeparator();
				tb.Add(MenuItem.get_Item("bullets"), false);
				tb.Add(MenuItem.get_Item("numbering"), false);
                tb.AddSeparator();
                tb.Add(MenuItem.get_Item("insertImage"), false);
                tb.AddSeparator();
                tb.Add(MenuItem.get_Item("insertTextBlock"), false);
				// Same HyperlinksActive condition as the context menu, so the toolbar and the menu
				// show the same hyperlink and anchor items.
				if (HyperlinksActive == true)
				{
                    tb.AddSeparator();
                    tb.Add(MenuItem.get_Item("insertHyperlink"), false);
                    tb.Add(MenuItem.get_Item("editHyperlink"), false);
                    tb.Add(MenuItem.get_Item("deleteHyperlink"), false);
                    tb.AddSeparator();
                    tb.Add(MenuItem.get_Item("addAnchor"), false);
                    tb.Add(MenuItem.get_Item("deleteAnchor"), false);
				}
                tb.AddSeparator();
				tb.Add(MenuItem.get_Item("undo"), false);
				tb.Add(MenuItem.get_Item("redo"), false);
                tb.AddSeparator();
				tb.Add(MenuItem.get_Item("cut"), false);
				tb.Add(MenuItem.get_Item("copy"), false);
				tb.Add(MenuItem.get_Item("paste"), false);
                tb.AddSeparator();

				tb.Add(MenuItem.get_Item("editHTML"), false);
                
			}
		}

		/// <summary>
		/// Changing mode on click buttons or menu items
		/// </summary>
		/// <param name="key">The key of clicked command</param>
		/// <param name="button">The clicked mouse button</param>
		protected override void OnMenuItemClick(string key, MouseButtons button)
		{
			// Only the SourceEditor toolbar buttons are handled here. Focus goes to the inner
			// control shown before the click is acted on. ExitEditHtml goes through
			// SwitchControlMode, which asks for confirmation, while View and Source only toggle
			// the preview.
			if (m_ControlMode == HTMLTextEditorControl.ControlMode.SourceEditor)
			{
				// Move focus to opened view
				InnerControl.Focus();

				switch (key)
				{
					case "ExitEditHtml":
                        {
                            SwitchControlMode(ControlMode.Editor);
                            break;
                        }
					case "View":
					case "Source":
						{
							SwitchSourceEditorMode();
							break;
						}			
				}
			}
		}
		#endregion

		#region Protected functions

		/// <summary>
		/// Loads the content, the mode may be automatically switched before content loading
		/// </summary>
		protected override void LoadContent()
		{
			// Does nothing when no property is bound. It makes sure the temp folder exists,
			// gathers images from the business item and from the content itself, writes them as
			// files, picks a mode on the first load, and hands the content to the editor or the
			// viewer. Any failure is logged and not rethrown, so the control may stay empty.
			if (BusinessProperty != null)
			{
				tsTextEditors.TraceEvent(TraceEventType.Verbose, 0,
					"Loading html editor content from property {0} ...", PropertyName);

				try
				{
					// When loading content we need to create temp catalog if it not exist
					if (Directory.Exists(m_TempPath) == false)
					{
						Directory.CreateDirectory(m_TempPath);
					}

					// Stays null unless the business item is an IRichContentItem; it is then
					// replaced with an empty dictionary below so the extraction always has a
					// target.
					Dictionary<string, byte[]> Images = null;

					// Determine need manage images, will be inline or in separate files
					if (base.Container.BusinessItem is IRichContentItem richContentItem)
					{
						Images = richContentItem.GetEmbeddedImages(m_PropName);
					}

					// The property value is expected to be a string or null; any other type throws
					// here and ends up in the catch below.
					string Content = (string)BusinessProperty.Value;


					// Strip off Inline images asset and save images to temp directory
					if (Images == null)
					{
						Images = new Dictionary<string, byte[]>();
					}

					// Embedded images found in the content are added to the same dictionary, and
					// the content comes back without them.
					Content = HtmlHelper.ExtractEmbeddedImages(Content, Images);

					// Save separate files
					if ((Images != null) && (Images.Count > 0))
					{
						// Only in read-only mode are the content's image paths rewritten through
						// PatchEmbeddedImageBasePath with m_ImagePath.
						if (ReadOnly)
							Content = HtmlHelper.PatchEmbeddedImageBasePath(Content, m_ImagePath);

						string FileName = "";
						foreach (KeyValuePair<string, byte[]> item in Images)
						{
							// Any folder part of the key is dropped, so the key "Temp_files/a.png"
							// is written to m_ImagePath\a.png. FileMode.Create overwrites a file
							// that already has that name.
							FileName = Path.Combine(m_ImagePath, Path.GetFileName(item.Key));
							if (!Directory.Exists(Path.GetDirectoryName(FileName)))
							{
								Directory.CreateDirectory(Path.GetDirectoryName(FileName));
							}

							using (FileStream target = new FileStream(FileName, FileMode.Create, FileAccess.Write))
							{
								target.Write(item.Value, 0, item.Value.Length);
								target.Close();
							}
						}
					}

					// Switch to appropriate mode
					if (m_ControlMode == ControlMode.None)
					{
						// The mode is chosen only on the first load; later reloads keep the
						// current mode. Read-only content always opens in the viewer.
						if (ReadOnly)
						{
							SetControlMode(ControlMode.Viewer);
						}
						else
						{
							// A writable content holding the marker anywhere opens in
							// SourceEditor, and the first occurrence of the marker is removed so
							// it does not show in the source. For example, the marker followed by
							// "<p>x</p>" opens as "<p>x</p>" in SourceEditor. Null or empty
							// content opens in Editor.
							int i = string.IsNullOrEmpty(Content) ? -1 : Content.IndexOf(SourceEditorMark);
							if (i >= 0)
							{
								SetControlMode(ControlMode.SourceEditor);
								Content = Content.Remove(i, SourceEditorMark.Length);
							}
							else
							{

								SetControlMode(ControlMode.Editor);
							}
						}
					}

					// Load content in edit mode
					switch (m_ControlMode)
					{
						case ControlMode.Editor:
							// Editor passes the temp folder with a trailing backslash only when
							// there are images, null otherwise; Viewer passes only whether images
							// exist.
							LoadHtmlDocument(Content, (Images != null && Images.Count > 0 ? m_TempPath + "\\" : null));
							break;
						case ControlMode.Viewer:
							LoadHtmlDocument(Content, (Images != null && Images.Count > 0));
							break;
						case ControlMode.SourceEditor:
							// SourceEditor shows the stored HTML as plain text.
							LoadTextDocument(Content);
							break;
					}
				}
				catch (Exception e)
				{
					tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to load html content: {0}", e);
				}
			}
		}

		/// <summary>
		/// Initialize the update process
		/// </summary>
        protected override void UpdateProperty(IUpdateParameter updateParameter = null)
		{
			// Writes back only when the content is modified, in one of three ways: raw source text
			// with the marker in SourceEditor mode, an empty string for an empty document, or
			// exported HTML otherwise. Modified is cleared afterwards even when nothing was
			// written because the property is missing or the control is read-only. Any failure is
			// logged and rethrown as BW2CancelledException, and m_InSetProperty is reset in the
			// finally block either way.
			if (Modified)
			{
				tsTextEditors.TraceEvent(TraceEventType.Verbose, 0,
					"Updating property {0} with html editor content ...", PropertyName);

				try
				{
					if (BusinessProperty != null && ReadOnly == false)
					{
						// Set before writing so that OnPropertyChanged, raised by the assignment,
						// does not reload the content it just received.
						m_InSetProperty = true;
                        IRichContentItem item = base.Container.BusinessItem as IRichContentItem;

							if (m_ControlMode == ControlMode.SourceEditor)
                        	{                        
                            	string content = TextEditor.Text;

                            	// With file-based images, each img tag's src is read out of the
                            	// source text. For example, the match <img alt="x"
                            	// src="Temp_files/a.png" becomes Temp_files/a.png after the text
                            	// up to src=" and all quotes are removed.
                            	if (item != null && item.RequiresInlineImages(m_PropName) == false)
                            	{
                                	// Extracts images from content html source
                                	string pattern = "<img.*?src=\".*?\"";

                                	MatchCollection matches = Regex.Matches(content, pattern, RegexOptions.IgnoreCase);
                                	if (matches.Count > 0)
                                	{
                                    	Dictionary<string, byte[]> images = new Dictionary<string, byte[]>();

                                    	foreach (Match match in matches)
                                    	{
                                        	string s = match.Value.Trim();
                                        	s = s.Remove(0, s.IndexOf("src=\"") + 5);
                                        	s = s.Replace("\"", "");
                                        	// A src starting with the temp files folder name is
                                        	// taken as relative and is joined under m_TempPath.
                                        	if (s.StartsWith(IMAGE_TEMP_FILES_FOLDER_NAME))
                                        	{
                                            	s = Path.Combine(m_TempPath, s);
                                        	}
                                        	// A src starting with "data" or "http" is left alone;
                                        	// the check is case-sensitive.
                                        	if (!s.StartsWith("data") && !s.StartsWith("http")) // skip images with inline data
                                        	{
                                            	try
                                            	{
                                                	if (File.Exists(s))
                                                	{
                                                    	string imageFileShortName = Path.GetFileName(s);
                                                    	// When no file of that short name is already in
                                                    	// m_ImagePath, the image gets a new GUID file name
                                                    	// that keeps the original extension. The src text is
                                                    	// then rewritten to the temp files folder plus that
                                                    	// name.
                                                    	if (!File.Exists(Path.Combine(m_ImagePath, imageFileShortName)))
                                                    	{
                                                        	// Image comes from control specific temp directory - rename it.
                                                        	imageFileShortName = Guid.NewGuid().ToString() + Path.GetExtension(s);
                                                    	}

                                                    	content = content.Replace(s, Path.Combine(IMAGE_TEMP_FILES_FOLDER_NAME, imageFileShortName));

                                                    	// Each short name is read only once. The file is
                                                    	// decoded with System.Drawing and saved again in its
                                                    	// own raw format into a byte array. A missing or
                                                    	// unreadable image is skipped without an error.
                                                    	if (!images.ContainsKey(Path.GetFileName(imageFileShortName)))
                                                    	{
                                                        	using (System.Drawing.Image source = System.Drawing.Image.FromFile(s))
                                                        	{
                                                            	using (MemoryStream target = new MemoryStream())
                                                            	{
                                                                	source.Save(target, source.RawFormat);
                                                                	target.Position = 0;

                                                                	byte[] source_bytes = new byte[target.Length];
                                                                	target.Read(source_bytes, 0, (int)target.Length);

                                                                	images.Add(imageFileShortName, source_bytes);
                                                            	}
                                                        	}
                                                    	}
                                                	}
                                            	}
                                            	catch
                                            	{
                                            	}
                                        	}
                                    	}
                                    	// Handed to the item only when at least one img tag
                                    	// matched, even if every image was skipped and the
                                    	// dictionary is empty.
                                    	item.SetEmbeddedImages(m_PropName, images);
                                	}
                            	}

                            	// The marker prefix is what makes LoadContent reopen this content
                            	// in SourceEditor mode and strip the marker again.
                            	BusinessProperty.Value = SourceEditorMark + content;
                        	}
						    else if (TextEditor.Document.IsEmpty)
                            {
                                // An empty document is stored as an empty string rather than as
                                // exported HTML.
                                BusinessProperty.Value = string.Empty;
                            }
                            else
                            {
                                if (item != null && item.RequiresInlineImages(m_PropName))
                                {
                                    // This is the editor's own options object, not a copy, so the
                                    // inline CSS settings below stay on it for later exports as
                                    // well, including the one in SwitchControlMode.
                                    HtmlDocumentExporterOptions options = TextEditor.Options.Export.Html;

                                    // Support embedded-in-email images
                                    if (updateParameter is HTMLTextEditorParameter prm && prm.ExportInline)
                                    {
                                        // Make it easy for the email to representation
                                        options.CssPropertiesExportType = CssPropertiesExportType.Inline;
                                        options.ExportRootTag = ExportRootTag.Body;
                                    }
                                    
                                    BusinessProperty.Value = TextEditor.Document.GetHtmlText(
                                        TextEditor.Document.Range,
                                        new InlineImagesUriProvider(),
                                        options);
                                }
                                else
                                {
                                    SaveImagesToFilesUriProvider uriProvider = null;

                                    // Items that ask for inline CSS get fresh options with inline
                                    // CSS and a body root tag, and a provider built with false as
                                    // its second argument; other items use the default export. In
                                    // both cases the provider collects the images, and the
                                    // resulting dictionary goes to the item, or nowhere when the
                                    // item is not an IRichContentItem.
                                    if (item != null && item.InlineCssStyles(m_PropName))
                                    {
                                        // ControlMode is Viewer, or Editor
                                        uriProvider = new SaveImagesToFilesUriProvider(m_TempPath, false);
                                        HtmlDocumentExporterOptions options = new HtmlDocumentExporterOptions();

                                        // Support default setup in email client
                                        options.CssPropertiesExportType = CssPropertiesExportType.Inline;
                                        options.ExportRootTag = ExportRootTag.Body;

                                        BusinessProperty.Value = TextEditor.Document.GetHtmlText(
                                         TextEditor.Document.Range,
                                         uriProvider,
                                         options);
                                    }
                                    else
                                    {
                                        // ControlMode is Viewer, or Editor
                                        uriProvider = new SaveImagesToFilesUriProvider(m_TempPath);
                                        BusinessProperty.Value = TextEditor.Document.GetHtmlText(
                                                 TextEditor.Document.Range,
                                                 uriProvider);
                                    }
                                    Dictionary<string, byte[]> imagesAsDictionary = uriProvider.GetImages();
                                    
                                    item?.SetEmbeddedImages(m_PropName, imagesAsDictionary);
                                }
                            }
					}
                    // Reset modified
                    Modified = false;
				}
				catch (Exception e)
				{
					tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to save html-editor content to the source property: {0}", e);
					throw new BW2CancelledException("Failed to save html-editor content: " + e.Message, null);
				}
				finally
				{
					m_InSetProperty = false;
				}
            }
        }

		/// <summary>
		/// Occurs just when control showing, this is editor fix for appearance errors what occurs when when showing.
		/// </summary>
		protected override void OnAppear(bool firsttime)
		{
			// The base handling runs first. Only a first-time appearance of a new item (ID 0)
			// whose business object has a non-empty Tables value marks the control modified;
			// SetControlMode and SwitchSourceEditorMode always pass false.
			base.OnAppear(firsttime);

			// If the control is created automatically during loading ...
			if (firsttime == true
				&& Container.BusinessItem.ID == 0
				&& string.IsNullOrEmpty(Container.BusinessItem.BusinessObject.Tables) == false)
			{
				// ... mark the control dirty. otherwise the user could discard the control
				// content accidentally and lost the text. We have a historical problem in
				// the System table with controls that hide comments and other data.
				this.Modified = true;
			}
		}

		/// <summary>
		/// This function is used for inserting a new block of html code into existing editing text.
		/// </summary>
		/// <param name="html">Html code to insert</param>
		/// <param name="insertAt">Specifies the location (InsertTop or InsertEnd) to insert the new html.</param>
		public void InsertHTML(string html, InsertPosition insertAt = InsertPosition.Top)
		{
			// Top inserts at document position 0, Current at the caret and End appends, with Top
			// as the default. It works on the editor document only, and a value outside the three
			// does nothing.
			switch (insertAt)
			{
				case InsertPosition.Top:
					{
						TextEditor.Document.InsertHtmlText(TextEditor.Document.CreatePosition(0), html);
					}
					break;
				case InsertPosition.Current:
					{
						TextEditor.Document.InsertHtmlText(TextEditor.Document.CaretPosition, html);
					}
					break;
				case InsertPosition.End:
					{
						TextEditor.Document.AppendHtmlText(html);
					}
					break;
			}
		}

		/// <summary>
		/// Loading document from html-source
        /// This method caters for situations where the input HTML is in fact RTF, especially pasting of RTF (places such as Snippets/tooltips)
		/// </summary>
		/// <param name="content">Content of html document. Can be mount point</param>
		/// <param name="withImages">Indicates if the document has images</param>
        public void LoadHtmlDocument(string content, bool withImages = true)
		{
			// Null content leaves the viewer as it is. RTF input is first converted to HTML, then
			// passed through the conversion service, and JavaScript is removed before display.
			if (content != null)
			{
                if (FormattedTextConverter.IsRtf(content))
                {
                    content = FormattedTextConverter.ConvertToHtml(content);
                }
                content = m_VNextHtmlToPrimeHtmlConvertService.Convert(content);
                string pageContentWithNoJavaScript = FormattedTextConverter.DeleteJavaScript(content);
               	// With images or the class flag, the page is written as UTF-8 to index.html in
               	// m_TempPath, overwriting any earlier one, and the viewer loads that file;
               	// otherwise the viewer gets the HTML string directly.
               	if (withImages || AlwaysLoadHtmlToViewerViaTemporaryFiles) // Always construct the temporary file
				{
					string fileName = Path.Combine(m_TempPath, "index.html");
					using (StreamWriter sw = new StreamWriter(new FileStream(fileName, FileMode.Create), Encoding.UTF8))
					{
						sw.Write(pageContentWithNoJavaScript);
						sw.Close();
					}
					m_HtmlViewer.LoadDocument(fileName);
				}
				else
				{
					m_HtmlViewer.LoadHtml(pageContentWithNoJavaScript);
				}
			}
		}

		/// <summary>
		/// Writing control layout properties
		/// </summary>
		/// <param name="Writer"></param>
		protected override void OnGetLayoutStream(ref System.IO.BinaryWriter Writer)
		{
            // The integer 1 is written ahead of the base layout data, so whatever reads this
            // stream must read that value first.
            Writer.Write(1);

			base.OnGetLayoutStream(ref Writer);
		}

        ///<Summary>
        ///Provides point to add hocks after document is loaded
        ///</Summary>
        protected override void OnTextEditorDocumentLoaded(object sender, EventArgs e)
        {
            // The base handling runs first. A waiting Modified value is applied only when the
            // editor handle exists, through BeginInvoke on the UI thread. The value is checked
            // again inside the delegate because an earlier queued call may already have used it
            // and set it to null. Without a handle the value stays waiting for a later load.
            base.OnTextEditorDocumentLoaded(sender, e);
            if (m_DelayedModified.HasValue && TextEditor.IsHandleCreated)
            {
                // Need to access modified property from main ui thread
                TextEditor.BeginInvoke(new MethodInvoker(()  =>
                {
                    if (m_DelayedModified.HasValue)
                    {
                        TextEditor.Modified = m_DelayedModified.Value;
                        m_DelayedModified = null;
                    }
                }));
            }

            // Removes the blank character from paragraphs holding a single blank character
            foreach (Paragraph paragraph in TextEditor.Document.Paragraphs)
            {
                // Only paragraphs whose range length is 2 and whose text is one whitespace
                // character qualify. The range without its last position is replaced with nothing,
                // which leaves the paragraph empty.
                if (paragraph.Range.Length == 2)
                {
                    string text = TextEditor.Document.GetText(paragraph.Range);
                    if (text.Length == 1 && text.Trim() == "")
                    {
                        TextEditor.Document.BeginUpdate();
                        try
                        {
                            TextEditor.Document.Replace(TextEditor.Document.CreateRange(paragraph.Range.Start, paragraph.Range.Length - 1), "");
                        }
                        finally
                        {
                            TextEditor.Document.EndUpdate();
                        }
                    }
                }
            }
        }
        #endregion

        #region Private structures

        /// <summary>
        /// Indicates the state of the ClipBoard buttons
        /// </summary>
        [Flags]
		private enum CopyPasteButtons { Cut = 0x001, Copy = 0x002, Paste = 0x004 }

		/// <summary>
		/// Indicates the Undo/Redo buttons state
		/// </summary>
		[Flags]
		private enum UndoCommandButtons { Undo = 0x0001, Redo = 0x0002 }

		/// <summary>
		/// Indicates the font state buttons
		/// </summary>
		[Flags]
		private enum FontPropertyButtons { Bold = 0x0001, Italic = 0x0002, Underline = 0x0004 }

		/// <summary>
		/// Indicates the hyperlink state buttons
		/// </summary>
		[Flags]
		private enum HyperlinkButtons { Insert = 0x0001, EditDelete = 0x0002 }

        #endregion

        public void ShowContextMenu(Point pos)
        {
            // Opens the menu that ConfigureContextMenu builds at the given point.
            base.m_ContextMenuManager.ShowContextMenu(pos);
        }

        public void CopyCommand(bool copyAll)
        {
            // Copies the viewer's current selection; does nothing when no viewer has been created.
            if (m_HtmlViewer != null)
            {
                m_HtmlViewer.CopySelected();
            }
        }

        public void PrintCommand()
        {
            // Runs the "printemail" action on the business item of the bound property; with no
            // business item nothing happens.
            var bItem = this.BusinessProperty.BusinessItem;
            if (bItem != null)
            {
                this.BusinessProperty.BusinessItem.InvokeAction("printemail");
            }
            
        }
    }
	#endregion
}
