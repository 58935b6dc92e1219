/*
 * Implements the shared base for rich-text editor controls that bind to one property of the
 * container's business item and draw a caption strip to the left of the input area. Setting
 * PropertyName rebinds the Changed, FallbackDefaultValueChanged and ReadOnlyChanged handlers, and
 * either loads content at once or leaves it for OnAppear, which reloads on first appearance or
 * after a property change. Subclasses fill in the many empty virtual hooks (content loading, text
 * edits, styles, spell checking); the shortcut table, the localization table and the context menu
 * manager only exist after their Init methods run. Layout is persisted through the binary layout
 * streams and the designer edit properties, where the configured name is kept apart from the real
 * bound property when FindProperty had to map a template name.
 */
#region namespaces
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.IO;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Skin;
using OblaTec.BW2Browser.Infos;

using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.API.Native;
using Nortavex.Controls.TextEditor;
using Nortavex.DocumentServer;
using OblaTec.BW2Browser.Controls;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using System.Diagnostics;
using OblaTec.BW2Browser;
using System.Xml;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

#endregion


namespace Nortavex.Controls
{
    public abstract class TextEditorControlBase : WindowsWrapperControl, IPropertyControl, ICaptionControl, ITextEditControl
    {
        protected SpellCheckerWrapperBase m_SpellCheckerWrapper;
        protected TextEditorWordHelper m_WordHelper;
        protected ContextMenuManager m_ContextMenuManager;

        /// <summary>
        /// The bound property, or null when PropertyName names no existing property; ReadOnly
        /// treats null as read-only.
        /// </summary>
        private BusinessProperty m_Prop;
        /// <summary>
        /// Set by OnPropertyChanged and consumed by OnAppear, so a value change while hidden
        /// triggers one reload on the next appearance.
        /// </summary>
        private bool m_PropertyWasChanged;
        protected string m_PropName = "";
        /// <summary>
        /// The property name as it was configured when it differed from the bound one (a template
        /// resolved by FindProperty, or a name unknown to the business item); it takes priority
        /// when saving layout and building the caption.
        /// </summary>
        protected string m_ConfiguredPropName;
        protected string m_CaptionKey = "";
        protected string m_CurrentCaption = "";
        protected bool m_IsDefaultContentSet;
        protected int m_Version = 0;
        protected int m_CaptionWidth;
        /// <summary>
        /// Static, so one table is shared by every editor instance; the first value stored for a
        /// key wins for all of them.
        /// </summary>
        protected static Dictionary<string, string> m_Localization;
        protected Dictionary<Keys, string> m_Shortcuts;
        protected bool m_SpellCheckerActive = false;

        protected Dictionary<string, TextStyle> m_Styles;
        protected string m_DefaultStyleName = "p";

        public override bool ReadOnly
        {
            get
            {
                // An editor without a bound property is always read-only, whatever the base flag
                // says.
                return (base.ReadOnly || (BusinessProperty == null || BusinessProperty.ReadOnly));
            }
            set
            {

                base.ReadOnly = value;
                // Notifies even when the value is unchanged, because the effective ReadOnly also
                // depends on the bound property.
                OnReadOnlyChanged();
            }
        }


        public bool SpellCheckerActive
        {
            get { return m_SpellCheckerActive; }
            set
            {
                // Requests made before the inner control exists are dropped and the flag keeps its
                // old value, so it must be set again once InnerControl is created.
                if (
                   m_SpellCheckerActive != value
                   &&
                   base.InnerControl != null
                   )
                {
                    m_SpellCheckerActive = value;

                    if (m_SpellCheckerActive)
                    {
                        this.EnableSpellChecker();
                    }
                    else
                    {
                        this.DisableSpellChecker();
                    }
                }
            }
        }

        protected BusinessProperty BusinessProperty
        {
            get { return m_Prop; }
        }

        /// <summary>
        /// Only the style table and default style are set up here; m_Shortcuts, m_Localization and
        /// m_ContextMenuManager stay null until InitShortcuts, InitLocalization and InitContextMenu
        /// run.
        /// </summary>
        public TextEditorControlBase(ControlContainer c)
            : base(c)
        {
            m_DefaultStyleName = "p";
            m_Styles = new Dictionary<string, TextStyle>();
        }


        protected override void OnDispose()
        {
            // Detaches the same three handlers the PropertyName setter attaches, so the property
            // stops calling into this control.
            if (m_Prop != null)
            {
                m_Prop.Changed -= OnPropertyChanged;
                m_Prop.FallbackDefaultValueChanged -= OnFallbackDefaultValue;
                m_Prop.ReadOnlyChanged -= OnReadOnlyChanged;
            }
        }

        protected virtual void InitLocalization()
        {
            // Created once per process; later calls keep the existing shared entries.
            if (m_Localization == null)
            {
                m_Localization = new Dictionary<string, string>();
            }
        }

        protected void AddLocalization(string key, string value)
        {
            // Duplicate keys are ignored rather than overwritten, so a subclass cannot replace a
            // text already registered by another editor.
            if (!m_Localization.ContainsKey(key))
            {
                m_Localization.Add(key, value);
            }
        }

        protected virtual void OnKeyPress(object sender, KeyPressEventArgs e)
        {
        }

        protected virtual void OnKeyUp(object sender, KeyEventArgs e)
        {
        }

        protected virtual void OnMouseUp(object sender, MouseEventArgs e)
        {
        }

        protected virtual void OnMouseClick(object sender, MouseEventArgs e)
        {

        }

        protected virtual void OnKeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
        }

        protected override void OnRefresh(Drawing Draw)
        {
            Size captionSize = Size.Empty;

            // With an empty caption nothing is measured and captionSize keeps height 0 for the
            // input frame below.
            if (this.CurrentCaption != "")
            {
                // The caption wraps inside the caption strip, which is CaptionWidth wide and as
                // tall as the control.
                captionSize = Draw.GetGraphics().MeasureString(
                    this.CurrentCaption,
                    Skin.ControlSkin.Font,
                    new SizeF(this.CaptionWidth, Size.Height)
                    ).ToSize();

                // Clamps the measured height to at least one pixel under the button height; e.g. a
                // measured 14 with ButtonHeight 22 becomes 21.
                if (captionSize.Height < Application.CurrentStyle.Metrics.ButtonHeight - 1)
                {
                    captionSize.Height = Application.CurrentStyle.Metrics.ButtonHeight - 1;
                }
                Skin.ControlSkin.DrawCaption(
                    Draw,
                    new Rectangle(0, 0, this.CaptionWidth, Size.Height),
                    this.CurrentCaption,
                    ControlState.Normal,
                    0,
                    new TextRenderInfo(OblaTec.BW2Browser.Skin.TextAlignment.Left, OblaTec.BW2Browser.Skin.TextAlignment.Left, StringTrimming.EllipsisCharacter));
            }

            // The input frame fills the rest of the width; with CaptionWidth 120 and width 500 it
            // spans x = 120 to 500 (380 wide).
            Skin.ControlSkin.DrawInputControl(
                Draw,
                new Rectangle(this.CaptionWidth, 0, Size.Width - this.CaptionWidth, Size.Height),
                captionSize.Height,
                ControlState.Normal,
                ControlCaption.WindowsWrapperControl
                );
        }

        protected virtual void LoadContent()
        {
        }

        protected virtual void UpdateProperty(IUpdateParameter updateParameter = null)
        {
        }

        protected virtual void LoadDefaultContent(string defaultContent)
        {
        }

        /// Remove part of text and insert a new one on its place
        public virtual void ReplaceText(int start, int length, string textToReplace)
        {
        }

        public virtual void InsertText(string text)
        {
        }
        public void InsertTextFragment(int lngNumber = -1)
        {
            try
            {
                // Reads the additional members of a fixed business object group; the first
                // member's GUID selects what the browse dialog lists.
                IBrowseable[] SearchGroupInfo = base.Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectGroupInfos["271396b1-c9a5-4916-91a3-7b656e53fb1b"].AdditionalGroupMembers;
                // GetUpperBound(0) is -1 for an empty array, so this only proceeds when at least
                // one member exists.
                if (SearchGroupInfo.GetUpperBound(0) >= 0)
                {
                    long itemID = 0L;
                    MessageBoxButton outButton = MessageBoxButton.OK;
                    // When the bound property supplies recommended filters, the filtered Browse
                    // overload is used; otherwise the plain one.
                    var searchFilters = m_Prop.UserValidationRuleRecommendedFilters;
                    if (searchFilters != null)
                    {
                        itemID = base.Container.BusinessItem.Browse("", SearchGroupInfo[0].GUID, 0L, "", "", ref outButton, searchFilters);
                    }
                    else
                    {
                        itemID = base.Container.BusinessItem.Browse(SearchGroupInfo[0].GUID, 0L, "", "", ref outButton);
                    }
                    // Item ID 0 means nothing was chosen in the browse dialog, and nothing is
                    // inserted.
                    if (itemID != 0L)
                    {
                        string insertText = string.Empty;
                        // The default -1 asks for the item's long text directly; any other number
                        // asks for the text with that number.
                        if (lngNumber == -1)
                        {
                            insertText = Container.ControlDataProvider.Portal.Cache.GetItemTextLong(itemID);
                        }
                        else
                        {
                            insertText = Container.ControlDataProvider.Portal.Cache.GetItemText(lngNumber, itemID, "Long");
                            // When the lookup returns the very string passed as its third
                            // argument, the long text is used instead.
                            if (insertText.Equals("Long"))
                            {
                                insertText = Container.ControlDataProvider.Portal.Cache.GetItemTextLong(itemID);
                            }
                        }

                        // Focus returns to the editor only when text was actually inserted.
                        if (!string.IsNullOrEmpty(insertText))
                        {
                            this.InsertText(insertText);
                            this.SetFocus();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // All failures, including lookup and browse errors, are only traced; callers never
                // see an exception.
                tsControls.TraceEvent(TraceEventType.Error, 1,
                    "Failed to insert a text fragment: {0}", new object[] { ex });
            }

        }

        /// Clear all content
        public virtual void ClearEditor()
        { 
        }

        public virtual void SelectText(int start, int length)
        {
        }
        public virtual void ClearSelection()
        {
        }
        protected virtual void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            // Only flags the change; the reload itself happens in OnAppear.
            m_PropertyWasChanged = true;
        }

        protected virtual void OnFallbackDefaultValue(BusinessProperty sender)
        {
        }

        #region IControl implementation

        public bool AutoDrawCaption
        {
            get { return false; }
        }

        public string CaptionKey
        {
            get
            {
                return this.m_CaptionKey;
            }
            set
            {
                // Null or empty keys are ignored and leave both the key and the current caption
                // unchanged.
                if (!string.IsNullOrEmpty(value))
                {
                    this.m_CaptionKey = value;

                    string tmpCaption = GetCaptionByKey(m_CaptionKey);
                    // Falls back to the caption for the property name when the key yields nothing
                    // and a property name is set.
                    if (string.IsNullOrEmpty(tmpCaption)
                        && this.m_PropName != "")
                    {
                        tmpCaption = GetCaptionByKey(m_PropName);
                    }
                    this.CurrentCaption = tmpCaption;
                }
            }
        }

        public int CaptionWidth
        {
            get { return m_CaptionWidth; }
            set
            {
                // Resizes before refreshing so the repaint in OnRefresh uses the new caption strip
                // width.
                m_CaptionWidth = value;
                ResizeControl();
                Refresh();
            }
        }

        public string CurrentCaption
        {
            get { return m_CurrentCaption; }
            set
            {
                m_CurrentCaption = value;
                Refresh();
            }
        }

        public string ConfiguredPropertyName
        {
            get
            {
                // Prefers the configured name, then the bound name, and returns "" rather than
                // null when neither is set.
                if (!string.IsNullOrEmpty(m_ConfiguredPropName))
                {
                    return m_ConfiguredPropName;
                }
                else if (!string.IsNullOrEmpty(PropertyName))
                {
                    return PropertyName;
                }
                return "";
            }
        }

        public string PropertyName
        {
            get
            {
                return m_PropName;
            }
            set
            {
                // Assigning the same name again does nothing, so handlers are never attached
                // twice.
                if (m_PropName != value)
                {
                    // Detaches from the old property first so it no longer raises events into this
                    // control after rebinding.
                    if (m_Prop != null)
                    {
                        m_Prop.Changed -= OnPropertyChanged;
                        m_Prop.FallbackDefaultValueChanged -= OnFallbackDefaultValue;
                        m_Prop.ReadOnlyChanged -= OnReadOnlyChanged;
                    }
                    m_PropName = value;

                    // Binding requires a non-empty name that exists on the container's business
                    // item; Container.BusinessItem must already be available.
                    if (!string.IsNullOrEmpty(m_PropName)
                        && Container.BusinessItem.Properties.Exists(m_PropName))
                    {
                        tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Property name has been set to [{0}]. Assigning property ...", new object[] { m_PropName });
                        m_Prop = Container.BusinessItem.Properties[m_PropName];
                        m_Prop.Changed += OnPropertyChanged;
                        m_Prop.FallbackDefaultValueChanged += OnFallbackDefaultValue;
                        m_Prop.ReadOnlyChanged += OnReadOnlyChanged;

                        // Content is loaded at once only when the inner control is visible;
                        // otherwise OnAppear loads it later.
                        if (InnerControl != null && InnerControl.Visible == true)
                        {
                            tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Loading text editor content has been triggered by setting property name");
                            LoadContent();
                        }
                    }
                    else
                    {
                        // An unknown or empty name leaves the editor unbound, which makes ReadOnly
                        // true.
                        m_Prop = null;
                    }

                    // Always raised after a name change because binding or unbinding alters the
                    // effective ReadOnly.
                    OnReadOnlyChanged();
                }
            }
        }

        public virtual bool IsHyperlinksActive
        {
            get
            {
                return false;
            }
        }

        #endregion

        protected override void OnGotFocus()
        {
            base.OnGotFocus();
        }

        protected override void OnDisappear()
        {
            base.OnDisappear();
        }

        protected override void OnAppear(bool firsttime)
        {
            // The toolbar is hidden on the first appearance only, so a later call can show it
            // again.
            if (firsttime == true &&
                this.ToolBar != null)
            {
                ToolBar.Visible = false;
            }

            base.OnAppear(firsttime);

            // Reloads on the first appearance or when the property changed while hidden; the flag
            // is reset even if no property is bound.
            if (firsttime == true
                || m_PropertyWasChanged == true)
            {
                m_PropertyWasChanged = false;

                if (BusinessProperty != null)
                {
                    tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Loading text editor content has been triggered by OnAppear event");
                    LoadContent();

                    // Clears Modified after loading so freshly loaded content is not reported as a
                    // user edit.
                    Modified = false;
                }
            }
        }

        protected virtual void InitSpellChecker()
        {
        }

        public virtual void EnableSpellChecker()
        {
        }

        public virtual void DisableSpellChecker()
        {
        }

        /// Set shortcuts for some command with a key that we pass
        public void AddShortcut(Keys key, string commandKey)
        {
            // The first command mapped to a key wins; m_Shortcuts must have been created by
            // InitShortcuts.
            if (!m_Shortcuts.ContainsKey(key))
            {
                m_Shortcuts.Add(key, commandKey);
            }
        }

        public void RemoveShortcut(Keys key)
        {
            // Removing a key that has no mapping does nothing.
            if (m_Shortcuts.ContainsKey(key))
            {
                m_Shortcuts.Remove(key);
            }
        }

        protected virtual void InitShortcuts()
        {
            m_Shortcuts = new Dictionary<Keys, string>();
        }

        /// Configure shortcuts for commands
        protected virtual void ConfigureShortcuts()
        {
        }

        protected void InitContextMenu()
        {
            // Must run before any of the context menu methods below, which all use
            // m_ContextMenuManager.
            m_ContextMenuManager = new ContextMenuManager(MenuItem);
        }

        public void AddSeparator()
        {
            m_ContextMenuManager.AddSeparator();
        }

        /// Clear all context menu items
        public void ClearContextMenu()
        {
            m_ContextMenuManager.ClearContextMenu();
        }

        /// Configure context menu items
        protected virtual void ConfigureContextMenu()
        {
            m_ContextMenuManager.ClearContextMenu();
        }
        
        public MenuItem AddContextMenuItem(string key, string captionKey, string tooltip, string pictureID)
        {
            return m_ContextMenuManager.AddMenuItem(key, captionKey, tooltip, pictureID);
        }

        public MenuItem AddContextMenuItem(string key, string captionKey, string tooltip, string pictureID, MenuItem.OnClickEventHandler onClick)
        {
            return m_ContextMenuManager.AddMenuItem(key, captionKey, tooltip, pictureID, onClick);
        }

        public MenuItem AddContextMenuItemCheck(string key, bool check, string captionKey, string tooltip, string pictureID)
        {
            return m_ContextMenuManager.AddCheckMenuItem(key, check, captionKey, tooltip, pictureID);
        }

        public delegate void OnConfigureContextMenuHandler(TextEditorControlBase editor);
        public event OnConfigureContextMenuHandler OnConfigureContextMenu;

        public void SetContextMenuHandler(OnConfigureContextMenuHandler onConfigureContextMenu)
        {
            // Uses +=, so registering the same handler twice makes it run twice per menu
            // configuration.
            OnConfigureContextMenu += onConfigureContextMenu;
        }

        protected void _OnConfigureContextMenu()
        {
            // Raises OnConfigureContextMenu only when at least one handler is attached, passing
            // this editor.
            if (OnConfigureContextMenu != null)
            {
                OnConfigureContextMenu(this);
            }
        }
        /// Add spell checker suggestions to the context menu
        protected virtual void ConfigureSpellCheckerMenu()
        {
            if (this.SpellCheckerActive)
            {
                TextEditorWord word = GetWordByCurrentPosition();
                // Suggestions are added only when a word exists at the cursor and the spell
                // checker flags it; the wrapper is told the word before filling the menu.
                if (word != null && m_SpellCheckerWrapper.IsMisspelledWord(word.Word))
                {
                    m_SpellCheckerWrapper.SetMisspelledWord(word);
                    m_SpellCheckerWrapper.FillSpellCheckSuggestions(m_ContextMenuManager);

                    this.m_ContextMenuManager.AddSeparator();
                }
            }
        }

        protected virtual void ConfigureSpellCheckerLanguageMenu()
        {
            // The separator and the spellcheck item are added in both branches; m_Localization
            // must contain the "spellcheck" key or the indexer throws.
            this.m_ContextMenuManager.AddSeparator();

            if (this.SpellCheckerActive
                && m_SpellCheckerWrapper != null)
            {
                // With an active checker the item becomes a submenu listing the available
                // dictionaries.
                MenuItem miSL = this.m_ContextMenuManager.AddMenuItem("spellcheck", m_Localization["spellcheck"],
                    "", "spellcheck");
                m_SpellCheckerWrapper.FillAvailableDictionaries(miSL);
            }
            else
            {
                // Without an active checker the item is still shown, but disabled.
                MenuItem mi = this.m_ContextMenuManager.AddMenuItem("spellcheck", m_Localization["spellcheck"],
                    "", "spellcheck");
                mi.Enabled = false;
            }
        }

        /// Handler for context menu item clicking
        protected virtual void OnContextMenuItemClick(MenuItem sender, MouseButtons Button)
        {
        }

        protected override void OnEditPropertyChanged(ref BusinessItem EditItem, string Name, object NewValue)
        {
            base.OnEditPropertyChanged(ref EditItem, Name, NewValue);
            switch (Name)
            {
                case "PropertyName":
                    {
                        // A name unknown to the business item is kept as the configured name; the
                        // editor is not rebound here.
                        string prevName = (string)NewValue;
                        if (!base.Container.BusinessItem.Properties.Exists(prevName))
                        {
                            this.m_ConfiguredPropName = prevName;
                        }
                        // The old caption is compared so the control repaints only when SetCaption
                        // actually changed the text.
                        string oldCaption = m_CurrentCaption;
                        SetCaption();

                        if (!oldCaption.Equals(m_CurrentCaption))
                        {
                            Refresh();
                        }
                    }
                    break;

                case "CaptionKey":
                    // Goes through the CaptionKey setter, which also recomputes and repaints the
                    // caption.
                    CaptionKey = (string)NewValue;
                    break;
            }
        }

        protected override void OnFillEditProperties(ref BusinessItem EditItem)
        {
            // PropertyName is written after the base call so the value chosen below is the one
            // left in the edit item.
            EditItem.Properties["CaptionKey"].Value = CaptionKey;
            base.OnFillEditProperties(ref EditItem);

            // Same priority as ConfiguredPropertyName: the configured name, then the bound name,
            // else "".
            if (!String.IsNullOrEmpty(m_ConfiguredPropName))
            {
                EditItem.Properties["PropertyName"].Value = m_ConfiguredPropName;
            }
            else if (BusinessProperty != null)
            {
                EditItem.Properties["PropertyName"].Value = PropertyName;
            }
            else
            {
                EditItem.Properties["PropertyName"].Value = "";
            }
        }

        protected override void OnSetLayoutStream(ref System.IO.BinaryReader Reader)
        {
            try
            {
                // Fields are read in the fixed order version, caption key, caption width, property
                // name.
                this.m_Version = Reader.ReadInt32();
                this.CaptionKey = Reader.ReadString();
                this.CaptionWidth = Reader.ReadInt32();
                // Assigning PropertyName here can bind the property and load content immediately
                // if the inner control is visible.
                this.PropertyName = Reader.ReadString();
                // A stored name that is not a real property is treated as a template; when
                // FindProperty maps it, the template is kept as the configured name and the mapped
                // property is bound.
                if (!base.Container.BusinessItem.Properties.Exists(PropertyName))
                {
                    string foundPropName = FindProperty(PropertyName);

                    if (foundPropName != null)
                    {
                        m_ConfiguredPropName = PropertyName;
                        PropertyName = foundPropName;
                    }
                }
            }
            catch
            {
            }

            // Runs even when reading failed, so the caption always reflects whatever fields were
            // read.
            SetCaption();
        }

        protected override void OnGetLayoutStream(ref System.IO.BinaryWriter Writer)
        {
            Writer.Write(CaptionKey);
            Writer.Write(CaptionWidth);
            // Writing the configured name rather than the resolved one keeps a template such as
            // Caption_Current intact for the next load.
            if (!String.IsNullOrEmpty(m_ConfiguredPropName))
            {
                Writer.Write(m_ConfiguredPropName);
            }
            else if (PropertyName != null)
            {
                Writer.Write(PropertyName);
            }
            else
            {
                Writer.Write("");
            }
        }

        protected override void OnExportLayout(System.Xml.XmlTextWriter tw, ExportContext Context)
        {
            // Nothing is written at all without an export context.
            if (Context == null) return;
            // The element is named after the runtime type's full name, so each subclass exports
            // under its own element.
            tw.WriteStartElement(this.GetType().ToString());
            WriteControlAttributes(tw, Context);
            if (ReadOnly == true)
            {
                tw.WriteAttributeString("ReadOnly", "1");
            }

            // Without a layout hint the control is exported at full width.
            if (this.LayoutHint == "")
            {
                tw.WriteAttributeString("Width", "100%");
            }
            tw.WriteEndElement();
        }

        /// <summary>
        /// Only sets m_CurrentCaption; callers must call Refresh themselves to repaint.
        /// </summary>
        protected void SetCaption()
        {
            if (!string.IsNullOrEmpty(m_ConfiguredPropName))
            {
                m_CurrentCaption = GetCaptionByKey(m_CaptionKey, m_ConfiguredPropName);
            }
            else if (BusinessProperty != null)
            {
                // For a bound property, its StreamPropertyFullName is the fallback caption field.
                m_CurrentCaption = GetCaptionByKey(m_CaptionKey, BusinessProperty.StreamPropertyFullName);
            }
            else
            {
                m_CurrentCaption = GetCaptionByKey(m_CaptionKey, "");
            }
        }

        /// <summary>
        /// Tries the key, then the field, then returns the field text itself; e.g. key "Notes" with
        /// field "" and no translations returns "Notes".
        /// </summary>
        private string GetCaptionByKey(string key, string field)
        {
            string tmpCaption = GetCaptionByKey(key);

            if (tmpCaption == TranslationCache.NO_TRANSLATION_FOUND)
            {
                // With no field, the key itself becomes the fallback, so an untranslated key is
                // shown as its raw text.
                if (field == "")
                {
                    field = key;
                }
                tmpCaption = GetCaptionByKey(field);

                if (tmpCaption == TranslationCache.NO_TRANSLATION_FOUND)
                {
                    tmpCaption = field;
                }
            }

            return tmpCaption;
        }

        protected string FindProperty(string propertyNameTemplate)
        {
            // Null or empty input is returned unchanged, so null stays null.
            if (String.IsNullOrEmpty(propertyNameTemplate))
            {
                return propertyNameTemplate;
            }

            string CURRENTTLANGUAGE = "[{currentlanguage}]";

            // Formats the value from Portal.User[0] as at least two digits; e.g. 3 becomes "03".
            string currentLanguageId = string.Format("{0:D2}", base.Container.ControlDataProvider.Portal.User[0]);
            string propName = null;

            if (propertyNameTemplate == "[prefix]_Code")
            {
                // This mapping is returned without checking that a Code property exists.
                propName = "Code";
            }
            else if (propertyNameTemplate.EndsWith(CURRENTTLANGUAGE, StringComparison.InvariantCultureIgnoreCase))
            {
                // Strips the suffix and appends the two-digit value; e.g.
                // "Title_[{currentlanguage}]" with 3 becomes "Title_03", used only if that
                // property exists.
                string languagePropertyName = propertyNameTemplate.Substring(0, propertyNameTemplate.Length - CURRENTTLANGUAGE.Length);
                languagePropertyName += currentLanguageId;

                if (base.Container.BusinessItem.Properties.Exists(languagePropertyName))
                {
                    propName = languagePropertyName;
                }
            }
            else if (propertyNameTemplate == "Caption_Current")
            {
                // "Caption_Current" maps to e.g. "Caption_Caption03", but only when that property
                // exists.
                if (base.Container.BusinessItem.Properties.Exists("Caption_Caption" + currentLanguageId))
                {
                    propName = "Caption_Caption" + currentLanguageId;
                }
            }
            else if (propertyNameTemplate == "Description_Current")
            {
                if (base.Container.BusinessItem.Properties.Exists("Description_Description" + currentLanguageId))
                {
                    propName = "Description_Description" + currentLanguageId;
                }
            }
            else if (!String.IsNullOrEmpty(base.Container.PatternGUID))
            {
                // With a pattern GUID, the part after the first underscore is used, e.g.
                // "Doc_Body" becomes "Body", without an existence check; a leading underscore
                // (index 0) gives no result.
                int index = propertyNameTemplate.IndexOf('_');
                if (index > 0)
                {
                    propName = propertyNameTemplate.Substring(index + 1);
                }
            }

            // Null means no mapping, which OnSetLayoutStream reads as "keep the stored name".
            return propName;
        }


        /// Find current word for the cursor
        protected virtual TextEditorWord GetWordByCurrentPosition()
        {
            return null;
        }

        public string GetTranslation(string code)
        {
            // Unknown codes are returned as they are, so a missing text shows its key.
            if (m_Localization.ContainsKey(code))
            {
                return m_Localization[code];
            }
            return code;
        }

        public void ImportDefaultStyles()
        {
            // Replaces the whole table; styles added earlier are dropped.
            m_Styles = new Dictionary<string, TextStyle>();

            var styles = FormattedTextConverter.GetStyles();
            if (styles != null)
            {
                foreach (var style in styles)
                {
                    // Dictionary.Add throws when two imported styles share a name.
                    m_Styles.Add(style.Name, style);
                }
            }
        }

        /// Set some new style to the current cursor position
        /// or change style for selection
        public virtual void SetStyle(string name)
        {
        }

        public virtual DocumentServer.TextStyle GetStyleValue(string element)
        {
            return null;
        }

        /// Make current style a default
        public virtual void SetDefaultStyle()
        {
        }

        /// Apply a style for all document
        public virtual void ApplyStyle(string name)
        {
        }

        /// Apply a style for all document
        public virtual void ApplyDefaultStyle()
        {
            // Uses m_DefaultStyleName, which the constructor sets to "p".
            ApplyStyle(m_DefaultStyleName);
        }

        protected virtual void ApplyStyleForDefaultText()
        {
        }

        /// <summary>
        /// Static trace sources shared by all editors; listeners and levels come from trace
        /// configuration under these names.
        /// </summary>
        protected static System.Diagnostics.TraceSource tsControls = new System.Diagnostics.TraceSource("Client.Controls");
        protected static System.Diagnostics.TraceSource tsTextEditors = new System.Diagnostics.TraceSource("Client.Controls.TextEditors");
    }
}
