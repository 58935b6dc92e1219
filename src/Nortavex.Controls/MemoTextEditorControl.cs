using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.TextEditor;
using DevExpress.XtraEditors;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Nortavex.DocumentServer;
using FormattedTextConverter = Nortavex.Controls.FormattedTextConverter;

namespace Nortavex.Controls
{
	/// <summary>
	/// Reprezentuje prvek pro zobrazení editoru textu
	/// </summary>
	[DesignerCategory("TextControls")]
	public class MemoTextEditorControl : TextEditorControlBase, IPropertyControl, ICaptionControl
	{
		#region Deklarace

		/// <summary>
		/// Dokument
		/// </summary>
		protected MemoEdit m_TextEditor;

		/// <summary>
		/// Příznak, zda jsme to nyní my
		/// </summary>
		private bool m_InSetProperty = false;

		/// <summary>
		/// Příznak, že byla provedena nějaká změna
		/// </summary>
		private bool m_Modified;

		/// <summary>
		/// Příznak pro povolení editace
		/// </summary>
		protected bool m_ReadOnly = false;

		#endregion

		#region Properties

		/// <summary>
		/// Dokument
		/// </summary>
		public MemoEdit TextEditor
		{
			get { return m_TextEditor; }
		}

		/// <summary>
		/// Příznak, že byla editace provedena
		/// </summary>
		[Browsable(false)]
		public override bool Modified
		{
			get
			{
				if (m_TextEditor == null) return false;
				// The control counts as modified if either the local flag or the editor's own
				// IsModified flag is set, so a change kept in either one still reaches
				// UpdateProperty.
				return m_Modified || TextEditor.IsModified;
			}
			set
			{
				m_Modified = value;
				if (m_TextEditor != null)
				{
					// The IsModified reset is wrapped in BeginUpdate and EndUpdate so it is
					// applied as one batched properties update.
					TextEditor.Properties.BeginUpdate();
					TextEditor.IsModified = value;
					TextEditor.Properties.EndUpdate();
				}
			}
		}

		/// <summary>
		/// Příznak, zda je prvek pouze pro čtení
		/// </summary>
		public override bool ReadOnly
		{
			// The control is read-only when either the layout setting or the base state says so;
			// the setter changes only the base state, so m_ReadOnly is set only from the
			// configuration menu or the layout stream.
			get { return m_ReadOnly || base.ReadOnly; }
			set { base.ReadOnly = value; }
		}

		#endregion

		#region Konstruktor

		/// <summary>
		/// Konstruktor prvku
		/// </summary>
		/// <param name="c">Kontejner</param>
		public MemoTextEditorControl(ControlContainer c) : base(c)
		{
			// A failing initialization does not stop construction; whatever was created is
			// disposed and traced, and TextEditor can then be null, so members that use it without
			// a null check assume initialization succeeded.
			try
			{
				InitControl();
			}
			catch (Exception e)
			{
				if (m_TextEditor != null)
				{
					m_TextEditor.AllowDrop = false;
					m_TextEditor.Dispose();
					m_TextEditor = null;
				}

				if (m_SpellCheckerWrapper != null)
				{
					m_SpellCheckerWrapper.Dispose();
					m_SpellCheckerWrapper = null;
				}

				tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to initialize text editor {0}", e);
			}
			// The edit item identifier is assigned after the try block, so it is set whether
			// initialization succeeded or not.
			EditItemGUID = "adc6d403-fd2b-49d4-bef9-dd554ce45ec7";
		}

		#endregion

		#region Inicializace

		/// <summary>
		/// Inicializace ovládacího prvku
		/// </summary>
		protected virtual void InitControl()
		{
			// Localization and styles come first because InitTextEdit applies the default style;
			// the inner control must exist before shortcuts and the context menu are set up.
			InitLocalization();
			ImportDefaultStyles();
			InitTextEdit();
			base.SetInnerControl(TextEditor);
			InitShortcuts();
			InitContextMenu();
		}

		/// <summary>
		/// Inicializace komponenty textového editoru
		/// </summary>
		protected virtual void InitTextEdit()
		{
			m_TextEditor = new MemoEdit();
			TextEditor.Name = GetType().ToString();

			TextEditor.Properties.BeginUpdate();

			try
			{
				TextEditor.TabStop = false;
				TextEditor.Properties.AcceptsTab = true;
				TextEditor.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
				TextEditor.Properties.WordWrap = true;
				TextEditor.Properties.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
				TextEditor.Properties.ContextMenu = null;
				TextEditor.Properties.Appearance.BackColor = Skin.ControlSkin[OblaTec.BW2Browser.Skin.ControlState.Normal, Container.Backcolor];
				TextEditor.Properties.AppearanceReadOnly.BackColor = Skin.ControlSkin[OblaTec.BW2Browser.Skin.ControlState.ROnly, Container.Backcolor];
				TextEditor.LookAndFeel.SetFlatStyle();

				ContextMenu m_ContextMenu = new ContextMenu();
				TextEditor.Properties.ContextMenu = m_ContextMenu;

				TextEditor.MouseUp += OnMouseUp;
				TextEditor.MouseClick += OnMouseClick;
				TextEditor.KeyDown += OnKeyDown;
				TextEditor.KeyPress += OnKeyPress;
				TextEditor.Properties.Validating += Properties_Validating;

				// Nastavení výchozího stylu
				SetDefaultStyle();
				ApplyDefaultStyle();
			}
			finally
			{
				TextEditor.Properties.EndUpdate();
			}
			// Applying the default style counts as no user change, so the modified state is
			// cleared after setup.
			Modified = false;
		}

		#endregion

		#region Eventy

		/// <summary>
		/// Handler eventu Validating
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void Properties_Validating(object sender, CancelEventArgs e)
		{
			// Zajistí, že změna nastavená pomocí IsModified v AfterEditorCreated zůsatane zachována a zavolá se Validate
			m_Modified = TextEditor.IsModified;
		}

		#endregion

		#region Prace s lokalizacemi

		/// <summary>
		/// Inicializace lokalizačních tabulek
		/// </summary>
		protected override void InitLocalization()
		{
			base.InitLocalization();
			AddLocalization("none", "None");
			AddLocalization("ignore", "SpellChecker_Ignore");
			AddLocalization("add", "SpellChecker_Add");
			AddLocalization("addGlobal", "SpellChecker_AddGlobal");
			AddLocalization("noSuggestions", "SpellChecker_NoSuggestions");
			AddLocalization("aligment", "Format_Align");
			AddLocalization("undo", "Undo");
			AddLocalization("redo", "Redo");
			AddLocalization("cut", "Cut");
			AddLocalization("copy", "Copy");
			AddLocalization("paste", "Paste");
			AddLocalization("insertTextBlock", "InsertTextBlock");
			AddLocalization("spellcheck", "SpellCheckLanguage");
		}

		#endregion

		#region Dispose handling

		/// <summary>
		/// Odregistruje prvek
		/// </summary>
		protected override void OnDispose()
		{
			if (TextEditor != null)
			{
				TextEditor.MouseUp -= OnMouseUp;
				TextEditor.MouseClick -= OnMouseClick;
				TextEditor.KeyDown -= OnKeyDown;
				TextEditor.KeyPress -= OnKeyPress;
				TextEditor.Properties.Validating -= Properties_Validating;
				TextEditor.Dispose();
				m_TextEditor = null;
			}

			if (m_SpellCheckerWrapper != null)
			{
				m_SpellCheckerWrapper.Dispose();
				m_SpellCheckerWrapper = null;
			}

			if (m_ContextMenuManager != null)
			{
				m_ContextMenuManager.Dispose();
				m_ContextMenuManager = null;
			}

			base.OnDispose();
		}

		#endregion

		#region virtuální metody pro práci s eventy

		/// <summary>
		/// Pokud je pužita pravá myš, zobrazí kontextové menu
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected override void OnMouseUp(object sender, MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Right)
			{
				// A left click is simulated at the right-click point first, so the caret moves
				// under the mouse and the menu acts on that position.
				TextEditor.SendMouse(e.Location, MouseButtons.Left);
				ConfigureContextMenu();
				m_ContextMenuManager.ShowContextMenu(TextEditor.PointToScreen(e.Location));
			}
		}


		/// <summary>
		/// Zpracuje klávesové zkratky
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected override void OnKeyDown(object sender, KeyEventArgs e)
		{
			// Shortcuts do nothing while the control is read-only; keys not in the table fall
			// through.
			if (!ReadOnly && m_Shortcuts.ContainsKey(e.KeyData))
			{
				string key = m_Shortcuts[e.KeyData]; // Klíč není vázán s property
				switch (key)
				{
					case "insertTextBlock":
						InsertTextFragment();
						break;

					default:
						break;
				}
			}
		}

		/// <summary>
		/// Pokud se změní ReadOnly, je potřeba aktualizovat UI.
		/// </summary>
		protected override void OnReadOnlyChanged()
		{
			base.OnReadOnlyChanged();

			if (ReadOnly)
			{
				TextEditor.Properties.BeginUpdate();
				try
				{
					TextEditor.Properties.ReadOnly = true;
				}
				finally
				{
					TextEditor.Properties.EndUpdate();
				}
			}
			else
			{
				TextEditor.Properties.BeginUpdate();
				try
				{
					TextEditor.Properties.ReadOnly = false;
				}
				finally
				{
					TextEditor.Properties.EndUpdate();
				}
			}
		}

		/// <summary>
		/// Pokud změnu nevyvolal tento prvek a editor je viditelný, natáhneme data z property do "našeho" prvku.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="OldValue">Původní hodnota</param>
		protected override void OnPropertyChanged(OblaTec.BW2Browser.BusinessObjects.BusinessProperty sender, object OldValue)
		{
			base.OnPropertyChanged(sender, OldValue);

			// Changes made by this control are skipped through m_InSetProperty, and a hidden
			// editor is not reloaded here.
			if (!m_InSetProperty && TextEditor.Visible)
			{
				tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Reloading text editor content has been triggered by OnProperyChange event");
				LoadContent();
			}
		}

		/// <summary>
		/// Initializes the spell checker and enables it
		/// </summary>
		protected override void InitSpellChecker()
		{
			m_SpellCheckerWrapper = new MemoSpellCheckerWrapper(this, Container.ControlDataProvider.Portal, m_Localization);
			m_WordHelper = new MemoWordHelper(this);
		}

		/// <summary>
		/// Zapne spellchecker
		/// </summary>
		public override void EnableSpellChecker()
		{
			// The spell checker is created on first use.
			if (m_SpellCheckerWrapper == null)
				InitSpellChecker();
			((MemoSpellCheckerWrapper)m_SpellCheckerWrapper).EnableSpellChecking(TextEditor, true);
		}

		/// <summary>
		/// Vypne spellchecker
		/// </summary>
		public override void DisableSpellChecker()
		{
			((MemoSpellCheckerWrapper)m_SpellCheckerWrapper).EnableSpellChecking(TextEditor, false);
			TextEditor.Refresh();
		}

		/// <summary>
		/// Inicializuje klávesové zkratky
		/// </summary>
		protected override void InitShortcuts()
		{
			base.InitShortcuts();
			AddShortcut(Keys.F4, "insertTextBlock");
		}

		/// <summary>
		/// Nakonfiguruje dostupné klávesové zkratky
		/// </summary>
		protected override void ConfigureShortcuts()
		{
		}

		#endregion

		#region ContextMenu

		/// <summary>
		/// Metoda pro konfiguraci kontextového menu
		/// </summary>
		protected override void ConfigureContextMenu()
		{
			base.ConfigureContextMenu();
			ConfigureSpellCheckerMenu();

			// Editing entries such as text block, cut and paste, and the language menu, appear
			// only when the control is editable; copy is always offered.
			if (!ReadOnly)
			{
				m_ContextMenuManager.AddMenuItem("insertTextBlock", GetTranslation("insertTextBlock"), "", "autotext", OnContextMenuItemClick);
				m_ContextMenuManager.AddSeparator();
				m_ContextMenuManager.AddMenuItem("cut", GetTranslation("cut"), "", "cut", OnContextMenuItemClick);
			}
			m_ContextMenuManager.AddMenuItem("copy", GetTranslation("copy"), "", "copy", OnContextMenuItemClick);
			if (!ReadOnly)
			{
				m_ContextMenuManager.AddMenuItem("paste", GetTranslation("paste"), "", "paste", OnContextMenuItemClick);
				ConfigureSpellCheckerLanguageMenu();
			}
			_OnConfigureContextMenu();
		}

		/// <summary>
		/// Metoda pro zpracování akce pro kontextové menu
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="Button"></param>
		protected override void OnContextMenuItemClick(OblaTec.BW2Browser.Tools.MenuItem sender, System.Windows.Forms.MouseButtons Button)
		{
			switch (sender.Key)
			{
				case "insertTextBlock":
					InsertTextFragment();
					break;

				case "cut":
					TextEditor.Cut();
					break;

				case "copy":
					TextEditor.Copy();
					break;

				case "paste":
					TextEditor.Paste();
					break;
			}
		}

		/// <summary>
		/// Metoda pro načtení obsahu
		/// </summary>
		protected override void LoadContent()
		{
			if (BusinessProperty != null)
			{
				tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Loading memo editor content from property [{0}]...", PropertyName);
				try
				{
					LoadTextDocument(BusinessProperty.Value as string);

					// Nastavení výchozího stylu
					SetDefaultStyle();
					// Modified is cleared before any fallback default text is loaded, so a freshly
					// loaded value is not saved back on leave.
					Modified = false;
					// The fallback default value is used only when the loaded text is empty.
					if (TextEditor.Text == string.Empty && BusinessProperty.FallbackDefaultValue != null)
					{
						LoadDefaultContent((string)BusinessProperty.FallbackDefaultValue);
					}
				}
				catch (Exception e)
				{
					tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to load content into syntax editor: {0}", e);
				}
			}
		}

		/// <summary>
		/// Načte data do memo editoru.
		/// </summary>
		/// <param name="content">Obsah editoru</param>
		private void LoadTextDocument(string content)
		{
			// Formatted input is reduced to plain text in two steps: BW2 HTML is first turned into
			// RTF, and RTF is then turned into plain text, so HTML input passes through both
			// conversions.
			if (!string.IsNullOrEmpty(content))
			{
				if (OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(content))
				{
					content = FormattedTextConverter.ConvertBW2HtmlToRtf(content);
				}

				if (FormattedTextConverter.IsRtf(content))
				{
					content = FormattedTextConverter.ConvertRtfToPlainText(content, false);
				}

				// The converted text replaces the current editor text.
				TextEditor.Text = content;
			}
			else
			{
				// A null or empty value clears the editor text.
				TextEditor.Text = string.Empty;
			}

			// The spell check runs even when no text was loaded.
			if (m_SpellCheckerActive)
				m_SpellCheckerWrapper.Check(TextEditor);
		}

		/// <summary>
		/// Metoda pro propsání hodnoty do property
		/// </summary>
		protected override void UpdateProperty(IUpdateParameter updateParameter = null)
		{
			if (Modified)
			{
				tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Updating property [{0}] with editor content ...", PropertyName);
				try
				{
					// Writing back happens only for a bound, editable control and never while a
					// write is already in progress.
					if (BusinessProperty != null && !ReadOnly && !m_InSetProperty)
					{
						// The flag is raised before the value is written, so the OnPropertyChanged
						// raised by that write does not reload the editor while its own text is
						// being saved; finally lowers it again even when the write throws.
						m_InSetProperty = true;
						BusinessProperty.Value = TextEditor.Text;
						// The modified state is cleared only after a successful write; on failure
						// it stays set and the error is traced.
						Modified = false;
					}
				}
				catch (Exception e)
				{
					tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to save memo editor content to the source property: {0}", e);
				}
				finally
				{
					m_InSetProperty = false;
				}
			}
		}

		/// <summary>
		/// Metoda volaná při leave události
		/// </summary>
		/// <param name="cancel"></param>
		protected override void OnLeave(ref bool cancel)
		{
			// Content is written back only when leaving is not cancelled and the control can take
			// focus and is editable.
			if (!cancel)
			{
				if (CanReceiveFocus && !ReadOnly)
				{
					UpdateProperty();
				}
			}

			base.OnLeave(ref cancel);
		}

		/// <summary>
		/// Metoda pro nahrazení výchozího obsahu
		/// </summary>
		/// <param name="defaultContent">Výchozí hodnota</param>
		protected override void LoadDefaultContent(string defaultContent)
		{
			if (!string.IsNullOrEmpty(defaultContent))
			{
				LoadTextDocument(defaultContent);

				// The default-content flag and its style are set only when the default text is not
				// empty; Modified is cleared so the default text is not saved as user input.
				m_IsDefaultContentSet = true;
				ApplyStyleForDefaultText();
				Modified = false;
			}
		}

		/// <summary>
		/// Nahradí text na pozicích
		/// </summary>
		/// <param name="start">Počáteční logická pozice</param>
		/// <param name="length">Délka nahrazovaného textu</param>
		/// <param name="textToReplace">Nahrazovaný text</param>
		public override void ReplaceText(int start, int length, string textToReplace)
		{
			// A null or empty replacement returns at once, so the given range is not removed
			// either.
			if (string.IsNullOrEmpty(textToReplace))
				return;
			// Remove and Insert follow the .NET string rules, so start and length must lie within
			// the current text; the caret is put at the start of the inserted text.
			TextEditor.Text = TextEditor.Text.Remove(start, length);
			TextEditor.Text = TextEditor.Text.Insert(start, textToReplace);
			TextEditor.SelectionStart = start;
		}

		/// <summary>
		/// Vloží text na aktuální pozici kurosru
		/// </summary>
		/// <param name="text">Vkládaný text</param>
		public override void InsertText(string text)
		{
			if (!string.IsNullOrEmpty(text))
			{
				// Inserted text is converted the same way as loaded content, then inserted at the
				// caret without replacing the selection.
				if (OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(text))
				{
					text = FormattedTextConverter.ConvertBW2HtmlToRtf(text);
				}

				if (FormattedTextConverter.IsRtf(text))
				{
					text = FormattedTextConverter.ConvertRtfToPlainText(text, false);
				}

				TextEditor.Text = TextEditor.Text.Insert(TextEditor.SelectionStart, text);
			}
		}

		/// <summary>
		/// Clears the whole document
		/// </summary>
		public override void ClearEditor()
		{
			TextEditor.Text = string.Empty;
		}

		/// <summary>
		/// Označí text v dokumentu
		/// </summary>
		/// <param name="start">Logická počáteční pozice textu k označení</param>
		/// <param name="length">Délka označeného textu</param>
		public override void SelectText(int start, int length)
		{
			TextEditor.Select(start, length);
		}

		/// <summary>
		/// Zruší označení textu v dokumentu
		/// </summary>
		public override void ClearSelection()
		{
			TextEditor.Select();
		}

		#endregion

		#region Metody CM

		/// <summary>
		/// Metoda, která umožňuje posluchačům rozpoznat změnu hodnoty v konfiguračním menu
		/// </summary>
		/// <param name="EditItem">EditItem, kterým je control upravován v konfiguračním menu</param>
		/// <param name="Name">Jméno editované vlastnosti EditItemu (property)</param>
		/// <param name="NewValue">Nová hodnota této vlastnosti</param>
		protected override void OnEditPropertyChanged(ref OblaTec.BW2Browser.BusinessObjects.BusinessItem EditItem, string Name, object NewValue)
		{
			base.OnEditPropertyChanged(ref EditItem, Name, NewValue);

			switch (Name)
			{
				case "ReadOnly":
					// A change from the configuration menu sets the layout read-only flag and
					// updates the editor right away.
					m_ReadOnly = (bool)NewValue;
					OnReadOnlyChanged();
					break;

				case "SpellcheckerActive":
					SpellCheckerActive = (bool)NewValue;
					break;
			}
		}

		/// <summary>
		/// Metoda, která umožňuje posluchačům naplnit EditItem, který bude nabídnut ke editaci v konfiguračním menu
		/// </summary>
		/// <param name="EditItem">EditItem, kterým je control upravován v konfiguračním menu</param>
		protected override void OnFillEditProperties(ref OblaTec.BW2Browser.BusinessObjects.BusinessItem EditItem)
		{
			base.OnFillEditProperties(ref EditItem);
			EditItem.Properties["ReadOnly"].Value = m_ReadOnly;
			EditItem.Properties["SpellcheckerActive"].Value = SpellCheckerActive;
		}

		#endregion

		#region Layout

		/// <summary>
		/// Přenačte stream isntance z dodaného streamu
		/// </summary>
		/// <param name="Reader">Reader</param>
		protected override void OnSetLayoutStream(ref BinaryReader Reader)
		{
			base.OnSetLayoutStream(ref Reader);
			try
			{
				// The read-only flag and then the spell checker state are read in the same order
				// OnGetLayoutStream writes them; a stream that ends early or fails is ignored and
				// keeps whatever values were read so far.
				m_ReadOnly = Reader.ReadBoolean();
				OnReadOnlyChanged();
				SpellCheckerActive = Reader.ReadBoolean();
			}
			catch
			{
			}
		}

		/// <summary>
		/// Vrací stream instance pro uložení do konfigurace
		/// </summary>
		/// <param name="Writer">Writer</param>
		protected override void OnGetLayoutStream(ref BinaryWriter Writer)
		{
			// The version number is written before the base class data.
			Writer.Write(1 /* Version */);
			base.OnGetLayoutStream(ref Writer);
			Writer.Write(m_ReadOnly);
			Writer.Write(m_SpellCheckerActive);
		}

		#endregion

		#region Styly

		protected override TextEditorWord GetWordByCurrentPosition()
		{
			return m_WordHelper.GetWordByPosition(TextEditor.SelectionStart);
		}

		public override void SetStyle(string name)
		{
			// An unknown style name or a missing style table leaves the font unchanged.
			if (m_Styles != null && m_Styles.ContainsKey(name))
			{
				TextStyle ts = m_Styles[name];
				TextEditor.Properties.BeginUpdate();
				// The style flags are combined into one FontStyle; with none set the result is
				// Regular, which is zero.
				FontStyle fs = (ts.Bold ? FontStyle.Bold : FontStyle.Regular) |
							   (ts.Italic ? FontStyle.Italic : FontStyle.Regular) |
							   (ts.Underline ? FontStyle.Underline : FontStyle.Regular);
				Font font = new Font(ts.FontName, ts.FontSize, fs);
				// The same font is set for the normal, focused and read-only appearances, so the
				// text looks the same in every state.
				TextEditor.Font = font;
				TextEditor.Properties.Appearance.Options.UseFont = true;
				TextEditor.Properties.Appearance.Font = font;
				TextEditor.Properties.AppearanceFocused.Options.UseFont = true;
				TextEditor.Properties.AppearanceFocused.Font = font;
				TextEditor.Properties.AppearanceReadOnly.Options.UseFont = true;
				TextEditor.Properties.AppearanceReadOnly.Font = font;
				TextEditor.Properties.EndUpdate();
			}
		}

		/// <summary>
		/// Nastaví výchozí styl
		/// </summary>
		public override void SetDefaultStyle()
		{
			SetStyle(m_DefaultStyleName);
		}

		/// <summary>
		/// Provede aplikaci textového stylu na výběr nebo na text od pozice kurzoru do konce zprávy
		/// </summary>
		/// <param name="name">Název stylu</param>
		public override void ApplyStyle(string name)
		{
			SetStyle(name);
		}

		/// <summary>
		/// Provede aplikaci výchozího stylu na výběr nebo na text od pozice kurzoru do konce zprávy
		/// </summary>
		public override void ApplyDefaultStyle()
		{
			ApplyStyle(m_DefaultStyleName);
		}

		/// <summary>
		/// Aplikuje styl pro text výchozího obsahu
		/// </summary>
		protected override void ApplyStyleForDefaultText()
		{
			TextEditor.Properties.BeginUpdate();
			Font defaultFont = new Font(TextEditor.Font, FontStyle.Italic);
			TextEditor.Properties.EndUpdate();
		}

		#endregion
	}
}
