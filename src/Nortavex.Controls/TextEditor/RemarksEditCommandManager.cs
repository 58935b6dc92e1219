/*
 * Builds and runs the command set for a RemarksEdit rich-text control. Init must run before
 * anything else: it swaps the control's command factory service for a wrapper, rewires the
 * control's keyboard shortcuts, then registers every editor command in the commands dictionary
 * under a string key, together with its caption, picture ID and optional shortcut.
 * GetContextMenuItems then builds a context menu by looking commands up by those keys.
 * ExecuteCommand runs a command for a key combination held in the local shortcuts map. Captions
 * and pictures come from the injected resource manager, and menu clicks run through the
 * interactive context.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using DevExpress.Utils.Commands;
using DevExpress.Utils.Menu;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.XtraRichEdit.Menu;
using DevExpress.XtraRichEdit.Services;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using Nortavex.Diagnostics.Extensions;
using Shortcut = Nortavex.Controls.TextEditor.TextEditorCommands.Shortcut;

namespace Nortavex.Controls.TextEditor
{
	class RemarksEditCommandManager
	{
		/// <summary>
		/// Static, so every manager instance logs command registration failures to the same trace
		/// source.
		/// </summary>
		private static TraceSource tsTextEditors = new TraceSource("Client.Controls.TextEditors");

		private readonly IInteractiveContext interactiveContext;

		private readonly IResourceManager resourceManager;

		/// <summary>
		/// Keyed by the string command keys passed to AddCommand, such as "bold" or "fromFile". The
		/// menu builders read it with the indexer, so a key that was never registered throws
		/// KeyNotFoundException.
		/// </summary>
		private readonly IDictionary<String, TextEditorCommand> commands = new Dictionary<String, TextEditorCommand>();

		/// <summary>
		/// Maps a combined Keys value, modifier OR key, to a command key. It only receives
		/// shortcuts whose command has RichEditCommandId.None, because all other shortcuts are
		/// handed to the control itself.
		/// </summary>
		private readonly IDictionary<Keys, String> shortcuts = new Dictionary<Keys, String>();

		public RemarksEditCommandManager(IInteractiveContext interactiveContext, IResourceManager resourceManager)
		{
			this.interactiveContext = interactiveContext;
			this.resourceManager = resourceManager;
		}

		/// <summary>
		/// The order matters: the factory service is replaced and default shortcuts are cleaned up
		/// before any command is registered, and AddShortcut may assign further shortcuts on top of
		/// those set in InitShortcuts.
		/// </summary>
		public void Init(RemarksEdit control)
		{
			ReplaceCommandService(control);
			InitShortcuts(control);
			InitCommonCommands(control);
			InitRtfCommands(control);
		}

		/// <summary>
		/// Handles only the shortcuts kept in the local map; shortcuts assigned to the control are
		/// handled by the control. Nothing runs when the control is read-only or when the
		/// combination is unknown.
		/// </summary>
		public void ExecuteCommand(RemarksEdit control, Keys keys)
		{
			if (control.ReadOnly)
				return;

			if (!shortcuts.TryGetValue(keys, out var commandKey))
				return;

			// Unlike menu clicks, this executes the command directly and not through
			// interactiveContext.ExecuteAsInteractive.
			commands[commandKey].Command.Execute();
		}

		/// <summary>
		/// This is an iterator, so none of this code runs until the caller enumerates the result.
		/// The bold, italic, underline and alignment states are read at that moment. If a
		/// registration block in Init failed partway, the commands after the failure are missing
		/// and looking up their keys here throws.
		/// </summary>
		public IEnumerable<DXMenuItem> GetContextMenuItems(RemarksEdit control)
		{
			if (control.ReadOnly)
			{
				// A read-only editor gets only copy and print, each starting a new group, and no
				// formatting entries.
				yield return CreateContextMenuItem("copy", true);
				yield return CreateContextMenuItem("print", true);

				yield break;
			}

			/// Font

			yield return CreateContextMenuItem("font", true);
			yield return CreateContextMenuItem("fontColor");
			yield return CreateContextMenuItem("fontBackColor");

			// With a selection, the state comes from the whole selected range. Without one, it
			// comes from the single character at the caret, for example position 10 with length 1.
			CharacterProperties properties = control.Document.Selection.Length > 0
				? control.Document.BeginUpdateCharacters(control.Document.Selection)
				: control.Document.BeginUpdateCharacters(control.Document.CaretPosition, 1);

			Boolean isBold = false;
			Boolean isItalic = false;
			Boolean isUnderline = false;

			try
			{
				// These nullable values can be null when the range has mixed formatting;
				// GetValueOrDefault then yields false for bold and italic.
				isBold = properties.Bold.GetValueOrDefault();
				isItalic = properties.Italic.GetValueOrDefault();
				isUnderline = properties.Underline.GetValueOrDefault() != UnderlineType.None;
			}
			finally
			{
				// In the finally block, so the Begin/EndUpdateCharacters pair stays balanced even
				// if reading a property throws.
				control.Document.EndUpdateCharacters(properties);
			}

			// Check states are a snapshot taken while the menu is built; they do not track later
			// changes to the document.
			yield return CreateContextMenuCheckItem("bold", isBold);
			yield return CreateContextMenuCheckItem("italic", isItalic);
			yield return CreateContextMenuCheckItem("underline", isUnderline);

			/// Paragraph - Align

			DXSubMenuItem alignMenu = new DXSubMenuItem(resourceManager.GetLocalizableText("Format_Align")) {BeginGroup = true};
			// Takes the paragraph that contains the caret; a selection spanning several paragraphs
			// is not considered for the alignment icon.
			Paragraph paragraph = control.Document.Paragraphs.Get(control.Document.CaretPosition);
			String alignCommandKey = String.Empty;

			// Maps the paragraph alignment to the command key whose picture becomes the submenu
			// icon. For example, Center gives "centerAlign", whose registered picture ID is
			// "center".
			switch (paragraph.Alignment)
			{
				case ParagraphAlignment.Center:
					alignCommandKey = "centerAlign";
					break;
				case ParagraphAlignment.Justify:
					alignCommandKey = "justifyAlign";
					break;
				case ParagraphAlignment.Left:
					alignCommandKey = "leftAlign";
					break;
				case ParagraphAlignment.Right:
					alignCommandKey = "rightAlign";
					break;
			}

			// Reuses the picture ID of the command that is currently active, so the Align submenu
			// shows the current alignment at a glance.
			alignMenu.ImageOptions.Image = resourceManager.GetPicture(commands[alignCommandKey].PictureID, new Size(16, 16));

			alignMenu.Items.Add(CreateContextMenuItem("centerAlign"));
			alignMenu.Items.Add(CreateContextMenuItem("justifyAlign"));
			alignMenu.Items.Add(CreateContextMenuItem("leftAlign"));
			alignMenu.Items.Add(CreateContextMenuItem("rightAlign"));

			yield return alignMenu;

			/// Paragraph - Indentation & Numbering

			yield return CreateContextMenuItem("incIndent");
			yield return CreateContextMenuItem("decIndent");
			yield return CreateContextMenuItem("paragraph");
			yield return CreateContextMenuItem("bullets", true);
			yield return CreateContextMenuItem("numbering");

			/// Insert Image

			DXSubMenuItem insertImageMenu = new DXSubMenuItem(resourceManager.GetLocalizableText("InsertImage")) {BeginGroup = true};
			insertImageMenu.ImageOptions.Image = resourceManager.GetPicture("picture", new Size(16, 16));
			insertImageMenu.Items.Add(CreateContextMenuItem("fromFile"));
			insertImageMenu.Items.Add(CreateContextMenuItem("fromDocMng"));

			yield return insertImageMenu;

			/// Hyperlink

			if (control.IsHyperlinksActive)
			{
				// These entries are only produced when the control reports hyperlinks as active;
				// otherwise the menu goes straight from Insert Image to Undo.
				yield return CreateContextMenuItem("insertHyperlink", true);
				yield return CreateContextMenuItem("editHyperlink");
				yield return CreateContextMenuItem("deleteHyperlink");

				yield return CreateContextMenuItem("addAnchor", true);
				yield return CreateContextMenuItem("deleteAnchor");
			}

			/// Commands

			yield return CreateContextMenuItem("undo", true);
			// The editable menu offers no copy entry; copy appears only in the read-only branch.
			yield return CreateContextMenuItem("redo");
			yield return CreateContextMenuItem("cut", true);
			yield return CreateContextMenuItem("paste");
			yield return CreateContextMenuItem("print", true);
		}

		private RichEditMenuItem CreateContextMenuItem(String commandKey, Boolean isBeginGroup = false)
		{
			TextEditorCommand command = commands[commandKey];

			// The click handler captures the TextEditorCommand and runs its RichEditCommand inside
			// interactiveContext.ExecuteAsInteractive. Icons are always requested at 16x16.
			return new RichEditMenuItem(command.Caption, (s, e) => interactiveContext.ExecuteAsInteractive(i => command.Command.Execute()), resourceManager.GetPicture(command.PictureID, new Size(16, 16))) {BeginGroup = isBeginGroup};
		}

		private RichEditMenuCheckItem CreateContextMenuCheckItem(String commandKey, Boolean isChecked, Boolean isBeginGroup = false)
		{
			TextEditorCommand command = commands[commandKey];

			// Same as CreateContextMenuItem, except the item is created with the check state
			// passed in by the caller.
			return new RichEditMenuCheckItem(command.Caption, isChecked, resourceManager.GetPicture(command.PictureID, new Size(16, 16)), (s, e) => interactiveContext.ExecuteAsInteractive(i => command.Command.Execute())) {BeginGroup = isBeginGroup};
		}

		private void ReplaceCommandService(RemarksEdit control)
		{
			// If the control has no command factory service, the replacement is skipped and the
			// control keeps its default command creation.
			IRichEditCommandFactoryService components = (IRichEditCommandFactoryService) control.GetService(typeof(IRichEditCommandFactoryService));
			if (components == null)
			{
				return;
			}

			// The existing service is removed first and then passed into the new
			// TextEditorCommandFactoryService, so the wrapper keeps a reference to the previous
			// factory.
			control.RemoveService(typeof(IRichEditCommandFactoryService));

			control.AddService(typeof(IRichEditCommandFactoryService), new TextEditorCommandFactoryService(control, components));
		}

		private void InitCommonCommands(RemarksEdit control)
		{
			// A single try covers every registration in this block. If one throws, the commands
			// after it are never added, while those already added stay registered.
			try
			{
				AddCommand(control, new UndoCommand(control), "undo", GetTranslation("Undo"), String.Empty, "undo", Keys.None, Keys.None);
				AddCommand(control, new RedoCommand(control), "redo", GetTranslation("Redo"), String.Empty, "redo", Keys.None, Keys.None);
				AddCommand(control, new TextEditorCutSelectionCommand(control), "cut", GetTranslation("Cut"), String.Empty, "cut", Keys.None, Keys.None);
				AddCommand(control, new TextEditorCopySelectionCommand(control), "copy", GetTranslation("Copy"), String.Empty, "copy", Keys.Control, Keys.C);
				AddCommand(control, new TextEditorPasteSelectionCommand(control), "paste", GetTranslation("Paste"), String.Empty, "paste", Keys.None, Keys.None);
				AddCommand(control, new TextEditorInsertImageCommand(control), "fromFile", GetTranslation("InsertImageFromFileSystem"), String.Empty, "picture", Keys.None, Keys.None);
				AddCommand(control, new TextEditorInsertDocumentPictureCommand(control, interactiveContext, resourceManager), "fromDocMng", GetTranslation("InsertImageFromDocumentManagement"), String.Empty, "picture", Keys.None, Keys.None);
				// The picture ID "printall" differs from the command key "print"; menu icons are
				// always loaded by PictureID and never by key.
				AddCommand(control, new PrintCommand(control), "print", GetTranslation("Print"), String.Empty, "printall", Keys.None, Keys.None);
			}
			catch (Exception ex)
			{
				tsTextEditors.Error1(ex, "Failed to initialize editor commands");
			}
		}

		private void InitRtfCommands(RemarksEdit control)
		{
			try
			{
				// Logged failures here are independent of InitCommonCommands, so common commands
				// can exist even when these fail, and the reverse.
				AddCommand(control, new ShowFontFormCommand(control), "font", GetTranslation("Font"), String.Empty, "font", Keys.None, Keys.None);
				AddCommand(control, new TextEditorChangeFontColorCommand(control), "fontColor", GetTranslation("Format_Font_Color"), String.Empty, "font_color", Keys.None, Keys.None);
				AddCommand(control, new TextEditorChangeFontBackColorCommand(control), "fontBackColor", GetTranslation("Format_Back_Color"), String.Empty, "back_color", Keys.None, Keys.None);
				AddCommand(control, new ToggleFontBoldCommand(control), "bold", GetTranslation("Format_Font_Bold"), String.Empty, "font_bold", Keys.None, Keys.None);
				AddCommand(control, new ToggleFontItalicCommand(control), "italic", GetTranslation("Format_Font_Italic"), String.Empty, "font_italic", Keys.None, Keys.None);
				AddCommand(control, new ToggleFontUnderlineCommand(control), "underline", GetTranslation("Format_Font_Underline"), String.Empty, "font_underline", Keys.None, Keys.None);
				AddCommand(control, new ToggleParagraphAlignmentLeftCommand(control), "leftAlign", GetTranslation("Format_Align_Left"), String.Empty, "left", Keys.None, Keys.None);
				AddCommand(control, new ToggleParagraphAlignmentCenterCommand(control), "centerAlign", GetTranslation("Format_Align_Center"), String.Empty, "center", Keys.None, Keys.None);
				AddCommand(control, new ToggleParagraphAlignmentRightCommand(control), "rightAlign", GetTranslation("Format_Align_Right"), String.Empty, "right", Keys.None, Keys.None);
				AddCommand(control, new ToggleParagraphAlignmentJustifyCommand(control), "justifyAlign", GetTranslation("Format_Align_Full"), String.Empty, "align_full", Keys.None, Keys.None);
				AddCommand(control, new IncrementIndentCommand(control), "incIndent", GetTranslation("Format_Indent"), String.Empty, "paragraph_indent", Keys.None, Keys.None);
				AddCommand(control, new DecrementIndentCommand(control), "decIndent", GetTranslation("Format_Outdent"), String.Empty, "paragraph_outdent", Keys.None, Keys.None);
				AddCommand(control, new ShowParagraphFormCommand(control), "paragraph", GetTranslation("Format_Paragraph"), String.Empty, "paragraph", Keys.None, Keys.None);
				// The bullets and numbering entries share one command class and differ only in the
				// ListType argument. The control is passed twice, once for each constructor
				// parameter.
				AddCommand(control, new TextEditorBulletedNumberingListCommand(control, TextEditorBulletedNumberingListCommand.ListType.Bullet, control), "bullets", GetTranslation("Format_Bullets"), String.Empty, "bullets", Keys.None, Keys.None);
				AddCommand(control, new TextEditorBulletedNumberingListCommand(control, TextEditorBulletedNumberingListCommand.ListType.Number, control), "numbering", GetTranslation("Format_Numbering"), String.Empty, "paragraph_numbering", Keys.None, Keys.None);
				AddCommand(control, new RichEditorInsertHyperlinkCommand(control, control, interactiveContext), "insertHyperlink", GetTranslation("InsertHyperlink"), String.Empty, "GenHyperlinkAdd", Keys.None, Keys.None);
				AddCommand(control, new TextEditorDeleteHyperlinkCommand(control, control), "deleteHyperlink", GetTranslation("DeleteHyperlink"), String.Empty, "GenHyperlinkRemove", Keys.None, Keys.None);
				AddCommand(control, new RichEditorEditHyperlinkCommand(control, control, interactiveContext), "editHyperlink", GetTranslation("EditHyperlink"), String.Empty, "GenHyperlinkEdit", Keys.None, Keys.None);

				AddCommand(control, new RichEditorAddAnchorCommand(control, interactiveContext), "addAnchor", GetTranslation("AddAnchor"), String.Empty, "GenAnchorAdd", Keys.None, Keys.None);
				AddCommand(control, new RichEditorDeleteAnchorCommand(control, interactiveContext), "deleteAnchor", GetTranslation("DeleteAnchor"), String.Empty, "GenAnchorRemove", Keys.None, Keys.None);
			}
			catch (Exception ex)
			{
				tsTextEditors.Error1(ex, "Failed to initialize editor commands");
			}
		}

		/// <summary>
		/// Every call here passes the modifier first and the key second. The first group removes
		/// built-in shortcuts; the second group binds combinations to built-in RichEditCommandIds.
		/// </summary>
		private void InitShortcuts(RemarksEdit control)
		{
			control.RemoveShortcutKey(Keys.Alt, Keys.I);
			control.RemoveShortcutKey(Keys.Alt | Keys.Control, Keys.I);
			control.RemoveShortcutKey(Keys.Alt | Keys.Control, Keys.V);
			control.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.D8);
			control.RemoveShortcutKey(Keys.Control, Keys.N);
			control.RemoveShortcutKey(Keys.Control, Keys.O);
			control.RemoveShortcutKey(Keys.Control, Keys.S);
			control.RemoveShortcutKey(Keys.None, Keys.F12);
			control.RemoveShortcutKey(Keys.None, Keys.F9);
			// Ctrl+Shift+Right is removed here and reassigned below to
			// IncrementParagraphOutlineLevel, so its earlier binding does not remain.
			control.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Left);
			control.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.Right);
			control.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.D);
			control.RemoveShortcutKey(Keys.Shift | Keys.Control, Keys.H);
			control.RemoveShortcutKey(Keys.Control, Keys.F9);
			control.RemoveShortcutKey(Keys.Control, Keys.PageDown);
			control.RemoveShortcutKey(Keys.Control, Keys.PageUp);

			control.AssignShortcutKeyToCommand(Keys.Alt | Keys.Control, Keys.Subtract, RichEditCommandId.InsertEmDash);
			control.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Right, RichEditCommandId.IncrementParagraphOutlineLevel);
			control.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Oemcomma, RichEditCommandId.DecreaseFontSize);
			control.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.OemPeriod, RichEditCommandId.IncreaseFontSize);
			control.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Oemplus, RichEditCommandId.ToggleFontSuperscript);
			control.AssignShortcutKeyToCommand(Keys.Shift | Keys.Control, Keys.Return, RichEditCommandId.InsertColumnBreak);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.D1, RichEditCommandId.SetSingleParagraphSpacing);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.D2, RichEditCommandId.SetDoubleParagraphSpacing);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.D5, RichEditCommandId.SetSesquialteralParagraphSpacing);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.Return, RichEditCommandId.InsertPageBreak);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.K, RichEditCommandId.ShowHyperlinkForm);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.OemCloseBrackets, RichEditCommandId.IncrementFontSize);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.OemOpenBrackets, RichEditCommandId.DecrementFontSize);
			// Both Ctrl+= and Ctrl+Shift+= are bound to ToggleFontSuperscript.
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.Oemplus, RichEditCommandId.ToggleFontSuperscript);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.Space, RichEditCommandId.ClearFormatting);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.Subtract, RichEditCommandId.InsertEnDash);
			control.AssignShortcutKeyToCommand(Keys.Shift, Keys.Return, RichEditCommandId.InsertLineBreak);
			control.AssignShortcutKeyToCommand(Keys.Shift, Keys.Space, RichEditCommandId.InsertNonBreakingSpace);
			control.AssignShortcutKeyToCommand(Keys.Shift, Keys.Tab, RichEditCommandId.ShiftTabKey);
			control.AssignShortcutKeyToCommand(Keys.None, Keys.Tab, RichEditCommandId.TabKey);

			// These formatting shortcuts match the context menu entries registered in
			// InitRtfCommands, but they are bound to the control's built-in command IDs.
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.D, RichEditCommandId.ShowFontForm);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.B, RichEditCommandId.ToggleFontBold);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.I, RichEditCommandId.ToggleFontItalic);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.U, RichEditCommandId.ToggleFontUnderline);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.L, RichEditCommandId.ToggleParagraphAlignmentLeft);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.E, RichEditCommandId.ToggleParagraphAlignmentCenter);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.R, RichEditCommandId.ToggleParagraphAlignmentRight);
			control.AssignShortcutKeyToCommand(Keys.Control, Keys.J, RichEditCommandId.ToggleParagraphAlignmentJustify);
		}

		private void AddCommand(RemarksEdit control, RichEditCommand command, String commandKey, String caption, String tooltip, String pictureID, Keys shortcutKey, Keys shortcutModifier)
		{
			// Wraps the command with the metadata the menu builders need. In the calls shown,
			// Tooltip is always String.Empty.
			TextEditorCommand commandWrapper = new TextEditorCommand();
			commandWrapper.Command = command;
			commandWrapper.Key = commandKey;
			commandWrapper.Caption = caption;
			commandWrapper.Tooltip = tooltip;
			commandWrapper.PictureID = pictureID;

			// A shortcut is created only when at least one of the two values is set. Of the calls
			// here, only "copy" passes values: Keys.Control as shortcutKey and Keys.C as
			// shortcutModifier.
			if (shortcutKey != Keys.None || shortcutModifier != Keys.None)
			{
				commandWrapper.Shortcut = new Shortcut()
				{
					Key = shortcutKey,
					Modifier = shortcutModifier
				};

				// This runs before commands.Add, so a shortcut is recorded even if the add below
				// then throws on a duplicate key.
				AddShortcut(control, commandWrapper.Shortcut, commandKey, command);
			}

			// Dictionary.Add throws ArgumentException on a duplicate key. Inside the Init blocks,
			// that exception is caught and logged, and the remaining commands of that block are
			// skipped.
			commands.Add(commandKey, commandWrapper);
		}

		private void AddShortcut(RemarksEdit control, Shortcut shortcut, String commandKey, RichEditCommand command)
		{
			if (shortcut == null)
				return;

			// Commands without a built-in ID cannot be bound through the control, so their
			// shortcuts go to the local map and ExecuteCommand runs them. All other commands are
			// bound on the control.
			if (command.Id.Equals(RichEditCommandId.None))
			{
				// The two values are combined with OR, so their order does not matter: Control | C
				// gives the same key either way. Adding the same combination twice throws.
				shortcuts.Add(shortcut.Key | shortcut.Modifier, commandKey);
			}
			else
			{
				// The Key and Modifier fields are passed through in the order they were stored.
				// For "copy", that order is Keys.Control then Keys.C.
				control.AssignShortcutKeyToCommand(shortcut.Key, shortcut.Modifier, command.Id);
			}
		}

		private String GetTranslation(String key)
		{
			// Thin wrapper so each registration line stays short; the text comes from the resource
			// manager's localization.
			return resourceManager.GetLocalizableText(key);
		}
	}
}
