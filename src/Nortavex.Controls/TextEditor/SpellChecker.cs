/*
 * Adds as-you-type spell checking to text editor controls, using Hunspell dictionaries that are
 * loaded once per process and shared by every editor. Each editor gets a wrapper; the wrapper asks
 * the shared dictionary store for a dictionary by language key. The first request for a key
 * extracts the .dic/.aff files from a zip and loads them on a background thread, queueing editors
 * that ask meanwhile. When loading finishes, each queued editor gets the dictionary on its own UI
 * thread through Control.Invoke. A context-menu path reads the word stored by SetMisspelledWord,
 * then offers suggestions, ignore, or add-to-dictionary, with added words saved through the portal
 * database.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using OblaTec.BW2Browser;
using DevExpress.XtraEditors;
using DevExpress.XtraRichEdit;
using DevExpress.XtraSpellChecker;
using DevExpress.XtraRichEdit.API.Native;
using System.Globalization;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using DevExpress.Utils.Zip;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Controls.TextEditor
{
    /// <summary>
    /// Holds one DevExpress SpellChecker per editor control and connects it to the shared
    /// SpellCheckerDictionaries instance. Subclasses override FixWord to change the text in their
    /// control.
    /// </summary>
    public abstract class SpellCheckerWrapperBase
    {
        protected static TraceSource tsTextEditors = new TraceSource("Client.Controls.TextEditors");

        /// <summary>
        /// Created and set up in the constructor; its Dictionaries, Culture and mode are later
        /// replaced by SpellCheckerDictionaries.SetDictionary.
        /// </summary>
        protected SpellChecker spellChecker;
        protected Control textEditor;
        protected OblaTec.BW2Browser.Portal portal;
        protected TextEditorControlBase ownerEditorControl;
        /// <summary>
        /// The active dictionary key, the None value, or null if setting the default dictionary
        /// threw. Only null and None turn off IsMisspelledWord and Check.
        /// </summary>
        protected string currentDictionaryKey;
        /// <summary>
        /// Set by SetMisspelledWord; the suggestion, ignore, add and fix methods read its Word,
        /// Start and Length, so they throw if it was never set.
        /// </summary>
        protected TextEditorWord currentWord;

        /// <summary>
        /// Upper bound on suggestion menu items added by FillSpellCheckSuggestions.
        /// </summary>
        protected const int MaxSpellWordCount = 5;
        protected const string CurrentLanguageRegistryEntryGuid = "842fa5d6-ff8a-43b3-9ee3-cf8fb7549f14";
        protected const string WordPersonnelGUID = "cba125eb-5416-4498-b70e-423595c80ed0";
        protected const string WordGlobalGUID = "c2e79c5e-a5fb-4a10-a032-ea5f16ee47c7";
        /// <summary>
        /// Menu key and stored key for "no dictionary".
        /// </summary>
        protected const string None = "none";

        internal SpellChecker GetSpellChecker()
        {
            return this.spellChecker;
        }

        internal Control GetEditControl()
        {
            return this.textEditor;
        }

        /// <summary>
        /// Localization is merged before the default dictionary is set. A failure while setting the
        /// dictionary is only traced, so the editor is still built, just without spell checking.
        /// </summary>
        protected SpellCheckerWrapperBase(TextEditorControlBase ownerEditorControl, Control textEditor, OblaTec.BW2Browser.Portal portal, Dictionary<string, string> localization)
        {
            this.ownerEditorControl = ownerEditorControl;
            this.textEditor = textEditor;
            this.portal = portal;

            this.spellChecker = new SpellChecker();
            // The built-in DevExpress form and context menu are switched off; suggestions go
            // through FillSpellCheckSuggestions instead.
            this.spellChecker.CheckAsYouTypeOptions.ShowSpellCheckForm = false;
            this.spellChecker.SpellCheckMode = SpellCheckMode.AsYouType;
            this.spellChecker.SetShowSpellCheckMenu(this.textEditor, false);

            this.InitLocalization(localization);
            try
            {
                this.SetDefaultDictionary();
            }
            catch (Exception ex)
            {
                tsTextEditors.TraceEvent(TraceEventType.Error, 1, "Failed to set default dictionary for the spell checker: {0}", ex.Message);
            }
        }

        public virtual void Dispose()
        {
            this.spellChecker.Dispose();
        }

        /// <summary>
        /// Adds default language-name translations into the dictionary the caller passed in. A key
        /// the caller already has keeps the caller's value; a null dictionary is left alone.
        /// </summary>
        private void InitLocalization(Dictionary<string, string> localization)
        {
            if (localization == null)
                return;

            SpellCheckerDictionaries dictionaries = SpellCheckerDictionariesFactory.GetInstance(this.portal);
            Dictionary<string, string> defaultLocalization = dictionaries.GetLocalization();

            foreach (KeyValuePair<string, string> pair in defaultLocalization)
            {
                if (!localization.ContainsKey(pair.Key))
                    localization.Add(pair.Key, pair.Value);
            }
        }

        /// <summary>
        /// Reads the language code from a registry entry item and asks the shared store to assign
        /// it. An unknown code still comes back from the store unchanged; only a null or empty
        /// result is replaced by None.
        /// </summary>
        private void SetDefaultDictionary()
        {
            String currentLanguage = this.portal.RegistryEntryItemText(SpellCheckerWrapperBase.CurrentLanguageRegistryEntryGuid, "[{SpellCheckerDictionary_LanguageCode}]");
            this.currentDictionaryKey = SpellCheckerDictionariesFactory.GetInstance(this.portal).SetDictionaryByLangCode(this, currentLanguage);
            if (String.IsNullOrEmpty(this.currentDictionaryKey))
                this.currentDictionaryKey = SpellCheckerWrapperBase.None;
        }

        /// <summary>
        /// Adds a checkbox item for None followed by one item for each available dictionary key.
        /// The item matching currentDictionaryKey is checked, and all items share
        /// OnDictionaryClick, which reads the item's Key.
        /// </summary>
        public void FillAvailableDictionaries(MenuItem item)
        {
            MenuItem.OnClickEventHandler itemClickEvent = new MenuItem.OnClickEventHandler(this.OnDictionaryClick);

            MenuItem none = item.Add(None, CheckBoxMenuItem.CheckBoxStyle.CheckBox, String.Equals(this.currentDictionaryKey, None), this.ownerEditorControl.GetTranslation(None));
            none.OnClick += itemClickEvent;

            foreach (String dictionaryKey in SpellCheckerDictionariesFactory.GetInstance(this.portal).GetDictionaryKeys())
            {
                MenuItem dictionaryItem = item.Add(dictionaryKey, CheckBoxMenuItem.CheckBoxStyle.CheckBox, String.Equals(this.currentDictionaryKey, dictionaryKey), this.ownerEditorControl.GetTranslation(dictionaryKey));
                dictionaryItem.OnClick += itemClickEvent;
            }
        }

        public virtual void OnDictionaryClick(MenuItem sender, MouseButtons button)
        {
            SetDictionary(sender.Key);
        }

        /// <summary>
        /// Stores whatever key the store returns, even while that dictionary is still loading in
        /// the background. A key not in the store's list leaves the checker with no dictionary.
        /// </summary>
        private void SetDictionary(string dictionaryKey)
        {
            this.currentDictionaryKey = SpellCheckerDictionariesFactory.GetInstance(this.portal).SetDictionary(this, dictionaryKey);
        }

        /// <summary>
        /// Lists at most MaxSpellWordCount suggestions for currentWord, each with its text as the
        /// caption. The grayed item is added only when the manager holds no items at all. The
        /// ignore and add items always follow, between separators.
        /// </summary>
        public void FillSpellCheckSuggestions(ContextMenuManager mng)
        {
            int suggestionsCount = 0;
            foreach (SuggestionBase item in this.spellChecker.GetSuggestions(this.currentWord.Word))
            {
                suggestionsCount++;
                MenuItem miSuggestion = mng.AddMenuItem("suggestion_" + (suggestionsCount + 1), item.Suggestion, "", "", this.OnSuggestionMenuItemClick);
                miSuggestion.CurrentCaption = item.Suggestion;
                if (suggestionsCount >= MaxSpellWordCount)
                    break;
            }
            // If no suggestions are available, add grayed item
            if (mng.GetMenuItemsCount() == 0)
                mng.AddMenuItem("noSuggestions", this.ownerEditorControl.GetTranslation("noSuggestions"), "", "");
            // Add other options
            mng.AddSeparator();
            mng.AddMenuItem("ignore", this.ownerEditorControl.GetTranslation("ignore"), "", "", this.OnSuggestionMenuItemClick);
            mng.AddMenuItem("add", this.ownerEditorControl.GetTranslation("add"), "", "", this.OnSuggestionMenuItemClick);
            mng.AddMenuItem("addGlobal", this.ownerEditorControl.GetTranslation("addGlobal"), "", "", this.OnSuggestionMenuItemClick);
            mng.AddSeparator();
        }

        /// <summary>
        /// Suggestion items have generated keys, so they reach the default branch, which puts the
        /// clicked caption in place of the word.
        /// </summary>
        protected virtual void OnSuggestionMenuItemClick(MenuItem sender, MouseButtons button)
        {
            switch (sender.Key)
            {
                case "ignore":
                    this.IgnoreWord();
                    break;
                case "add":
                    this.AddWord(false);
                    break;
                case "addGlobal":
                    this.AddWord(true);
                    break;
                default:
                    this.FixWord(sender.CurrentCaption);
                    break;
            }
        }

        protected virtual void FixWord(string word)
        {

        }

        /// <summary>
        /// The word goes on this checker's ignore list only, not on the shared dictionaries.
        /// FixWord is then called with the word unchanged, and Word is cleared afterwards.
        /// </summary>
        protected virtual void IgnoreWord()
        {
            this.spellChecker.IgnoreList.Add(this.currentWord.Word);
            this.FixWord(this.currentWord.Word);
            this.currentWord.Word = "";
        }

        /// <summary>
        /// The word is added to the checker's in-memory dictionary first and then saved as a
        /// business item in one transactional script. If saving throws, the error is only traced:
        /// the in-memory add stays and FixWord is skipped.
        /// </summary>
        protected virtual void AddWord(bool addAsGlobal)
        {
            try
            {
                this.spellChecker.DictionaryHelper.AddWord(this.currentWord.Word);

                using (DBScript s = this.portal.CreateTransactionalDBScript())
                {
                    BusinessItem bi;
                    if (addAsGlobal)
                    {
                        bi = this.portal.CreateItem(WordGlobalGUID);
                    }
                    else
                    {
                        bi = this.portal.CreateItem(WordPersonnelGUID);
                        // Only personal entries store the owner's user ID. InitUserDictionary
                        // treats a null user ID as a global entry.
                        bi.Properties["SpellCheckerWord_User_ID"].ManagedValue = this.portal.User.ID;
                    }

                    bi.Properties["SpellCheckerWord_Word"].ManagedValue = this.currentWord.Word;
                    bi.SaveAndCloseToDBScript(s, false);
                    s.Execute();
                }

                this.FixWord(this.currentWord.Word);
            }
            catch (Exception ex)
            {
                tsTextEditors.TraceEvent(TraceEventType.Error, 1, "Failed to save currentWord to this.portal base: {0}", ex.Message);
            }
        }

        /// <summary>
        /// Returns false for an empty word, when no dictionary is active, or when building the
        /// culture or checking throws. For example, with the key "de-CH" the word is checked under
        /// CultureInfo("de-CH").
        /// </summary>
        public bool IsMisspelledWord(string word)
        {
            if (String.IsNullOrEmpty(word) || String.IsNullOrEmpty(this.currentDictionaryKey) || this.currentDictionaryKey == SpellCheckerWrapperBase.None)
                return false;

            try
            {
                return this.spellChecker.IsMisspelledWord(word, new CultureInfo(this.currentDictionaryKey));
            }
            catch
            {
            }

            return false;
        }

        public void SetMisspelledWord(TextEditorWord word)
        {
            this.currentWord = word;
        }

        /// <summary>
        /// Does nothing while no dictionary is active, so controls are not checked without a
        /// dictionary.
        /// </summary>
        public void Check(Control control)
        {
            if (String.IsNullOrEmpty(this.currentDictionaryKey) || this.currentDictionaryKey == SpellCheckerWrapperBase.None)
                return;
            this.spellChecker.Check(control);
        }
    }

    /// <summary>
    /// Supplies a single SpellCheckerDictionaries instance for the whole process, built lazily with
    /// double-checked locking. Only the portal passed on the first call is used; later calls return
    /// the same instance whatever portal they pass.
    /// </summary>
    internal sealed class SpellCheckerDictionariesFactory
    {
        static SpellCheckerDictionaries m_Dictionaries;
        static readonly Object m_DictionariesLock = new Object();

        private SpellCheckerDictionariesFactory()
        {
        }

        public static SpellCheckerDictionaries GetInstance(OblaTec.BW2Browser.Portal p)
        {
            if (m_Dictionaries == null)
            {
                lock(m_DictionariesLock)
                {
                    if (m_Dictionaries == null)
                    {
                        m_Dictionaries = new SpellCheckerDictionaries(p);
                    }
                }
            }
            return m_Dictionaries;
        }
    }

    /// <summary>
    /// This class provides dictionaries for the spell checker.
    /// </summary>
    class SpellCheckerDictionaries
    {
        /// <summary>
        /// Two trace sources: errors for directory scanning and the user dictionary go to the
        /// general controls source, the rest to the text editors source.
        /// </summary>
        private static readonly TraceSource tsControls = new TraceSource("Client.Controls");
        private static readonly TraceSource tsTextEditors = new TraceSource("Client.Controls.TextEditors");

        private const string WordPersonnelGUID = "cba125eb-5416-4498-b70e-423595c80ed0";
        private const string WordGlobalGUID = "c2e79c5e-a5fb-4a10-a032-ea5f16ee47c7";

        /// <summary>
        /// One custom dictionary shared by every spell checker. It holds global words and the
        /// current user's words, and is built on the first successful dictionary load.
        /// </summary>
        private SpellCheckerCustomDictionary m_UserDictionary = null;
        private readonly OblaTec.BW2Browser.Portal m_Portal;

        /// <summary>
        /// List of available dictionary keys.
        /// </summary>
        private readonly List<string> m_DictionaryKeys;

        /// <summary>
        /// Dictionary of dictionary keys and an actual dictionary objects.
        /// If a dictionary is not loaded yet but is required for a spellchecker,
        /// then the value is null for its key. When the dictionary is loaded it
        /// is assigned to its key.
        /// </summary>
        private readonly Dictionary<string, ISpellCheckerDictionary> m_LoadedDictionaries;

        /// <summary>
        /// SpellChecker queues for every dictionary object to initialize a spell checker
        /// when some not loaded dictionary is required for the spell checker.
        /// </summary>
        private readonly Dictionary<string, Queue<SpellCheckerWrapperBase>> m_SpellCheckerQueues;

        /// <summary>
        /// Dictionary of language codes and a translation for default language names.
        /// If language name is not found in the dictionary, then an actual language name
        /// is returned.
        /// </summary>
        private readonly Dictionary<string, string> m_Localization;

        /// <summary>
        /// Lock for accessing all the collections,
        /// the dictionary object and for selecting the object for the operation.
        /// </summary>
        readonly Object m_Lock;
        /// <summary>
        /// Lock for checking if the user dictionary exists and creating
        /// the dictionary if it does not exist.
        /// </summary>
        readonly Object m_UserDictionaryLock;

        /// <summary>
        /// The locks are created first, then the dictionary keys are scanned from disk, then the
        /// localization is read from the database. All of this runs once, on the first GetInstance
        /// call.
        /// </summary>
        public SpellCheckerDictionaries(OblaTec.BW2Browser.Portal p)
        {
            this.m_Lock = new Object();
            this.m_UserDictionaryLock = new Object();

            this.m_Portal = p;
            this.m_DictionaryKeys = new List<string>();
            this.LoadDictionaryKeys();

            this.m_LoadedDictionaries = new Dictionary<string, ISpellCheckerDictionary>();
            this.m_SpellCheckerQueues = new Dictionary<string, Queue<SpellCheckerWrapperBase>>();

            this.m_Localization = new Dictionary<string, string>();
            this.InitLocalization();
        }

        /// <summary>
        /// Maps each normalized language code from the dictionary table to the item's medium text.
        /// When two rows give the same code, the first row wins.
        /// </summary>
        private void InitLocalization()
        {
            String query = "SELECT SpellCheckerDictionary_ID, SpellCheckerDictionary_LanguageCode FROM tbw2SpellCheckerDictionary";
            OblaTec.BW2Browser.Tools.Table spellCheckerDictionary = this.m_Portal.GetTableNoCacheUpdate(query);

            for (int row = 0; row < spellCheckerDictionary.Rows.Count; row++)
            {
                // Transforming language code (just In Case)
                String langCode = this.MapCultureInfo(spellCheckerDictionary.GetValue(row, 1).ToString());

                Int64 itemID = Convert.ToInt64(spellCheckerDictionary.GetValue(row, 0));
                string translation = this.m_Portal.Cache.GetItemTextMedium(itemID);

                if (!this.m_Localization.ContainsKey(langCode)) this.m_Localization.Add(langCode, translation);
            }
        }

        private string DictionaryPath
        {
            get
            {
                // Dictionaries are zip files in Common\Dict under the application startup folder.
                // A file named de-CH.zip gives the key "de-CH".
                return Path.Combine(this.m_Portal.Application.StartupPath, "Common\\Dict");
            }
        }

        private string ExtractedDictionaryPath
        {
            get
            {
                return Path.Combine(this.DictionaryPath, "Temp");
            }
        }

        public Dictionary<String, String> GetLocalization()
        {
            return this.m_Localization;
        }

        public IEnumerable<String> GetDictionaryKeys()
        {
            return this.m_DictionaryKeys;
        }

        /// <summary>
        /// Only zip files whose name without extension is accepted by CultureInfo become keys; the
        /// rest are traced and skipped. A missing directory leaves the key list empty.
        /// </summary>
        private void LoadDictionaryKeys()
        {
            if (Directory.Exists(this.DictionaryPath))
            {
                string[] dictionaries = Directory.GetFiles(this.DictionaryPath, "*.zip");

                tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Found {0} zip files in the spellchecker dictionary directory {1}", dictionaries != null ? dictionaries.Length : 0, this.DictionaryPath);

                // Get dictionary info
                foreach (string dictFullPath in dictionaries)
                {
                    string dictFileName = Path.GetFileNameWithoutExtension(dictFullPath);
                    try
                    {
                        new CultureInfo(dictFileName);
                        this.m_DictionaryKeys.Add(dictFileName);
                    }
                    catch
                    {
                        tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to convert dictionary file name [{0}] to culture info", dictFileName);
                    }
                }
            }
            else
            {
                tsControls.TraceEvent(TraceEventType.Warning, 1, "Spellchecker dictionary directory does not exist: {0}", this.DictionaryPath);
            }
        }

        /// <summary>
        /// Normalizes the language code first, so "EN-uk" from the registry becomes "en-GB" before
        /// the key lookup.
        /// </summary>
        public string SetDictionaryByLangCode(SpellCheckerWrapperBase spellChecker, string langCode)
        {
            langCode = this.MapCultureInfo(langCode);
            return this.SetDictionary(spellChecker, langCode);
        }

        /// <summary>
        /// Returns null if the dictionary is not loaded.
        /// In this case it has to be loaded and then assigned to the spell checker.
        /// </summary>
        public string SetDictionary(SpellCheckerWrapperBase spellChecker, string dictionaryKey)
        {
            // A null key or one not in the list clears the checker's dictionary at once. The key
            // is still returned unchanged, whether it is null, unknown, loaded or still loading.
            if (dictionaryKey == null || !this.m_DictionaryKeys.Contains(dictionaryKey))
            {
                this.SetDictionary(spellChecker, (ISpellCheckerDictionary)null);
            }
            else
            {
                ISpellCheckerDictionary dictionary = null;
                lock (this.m_Lock)
                {
                    // The first request for a key stores a null placeholder, queues the wrapper
                    // and starts the load. Because the placeholder is added inside the lock, only
                    // one load starts per key.
                    if (!this.m_LoadedDictionaries.ContainsKey(dictionaryKey))
                    {
                        this.m_LoadedDictionaries.Add(dictionaryKey, null);
                        if (!this.m_SpellCheckerQueues.ContainsKey(dictionaryKey))
                        {
                            this.m_SpellCheckerQueues.Add(dictionaryKey, new Queue<SpellCheckerWrapperBase>());
                        }
                        this.m_SpellCheckerQueues[dictionaryKey].Enqueue(spellChecker);

                        BackgroundWorker worker = new BackgroundWorker();
                        worker.DoWork += (object sender, DoWorkEventArgs args) =>
                        {
                            this.LoadDictionary(dictionaryKey);
                        };
                        // LoadDictionary runs on a thread-pool thread, so it must not touch
                        // controls directly.
                        worker.RunWorkerAsync(this);
                    }
                    else if ((dictionary = this.m_LoadedDictionaries[dictionaryKey]) == null)
                    {
                        if (!this.m_SpellCheckerQueues.ContainsKey(dictionaryKey))
                        {
                            this.m_SpellCheckerQueues.Add(dictionaryKey, new Queue<SpellCheckerWrapperBase>());
                        }
                        this.m_SpellCheckerQueues[dictionaryKey].Enqueue(spellChecker);
                    }

                }
                // A loaded dictionary is assigned on the caller's thread, outside the lock.
                // Wrappers that were queued instead get it later from LoadDictionary.
                if (dictionary != null)
                {
                    this.SetDictionary(spellChecker, dictionary);
                }
            }
            return dictionaryKey;
        }

        /// <summary>
        /// Puts the given dictionary and the shared user dictionary on the wrapper's checker and
        /// switches it to as-you-type mode. A null dictionary switches the checker to on-demand
        /// mode with the invariant culture. The control is then refreshed or checked again.
        /// </summary>
        private void SetDictionary(SpellCheckerWrapperBase spellCheckerWrapper, ISpellCheckerDictionary dictionary)
        {
            SpellChecker spellChecker = spellCheckerWrapper.GetSpellChecker();
            // FIll dictionaries and map culture
            if (dictionary != null)
            {
                // Clearing first leaves at most one language dictionary plus the user dictionary
                // on the checker.
                spellChecker.Dictionaries.Clear();
                if (!spellChecker.Dictionaries.Contains(dictionary))
                {
                    spellChecker.Dictionaries.Add(dictionary);
                }
                if (this.m_UserDictionary != null)
                {
                    if (!spellChecker.Dictionaries.Contains(this.m_UserDictionary))
                    {
                        spellChecker.Dictionaries.Add(this.m_UserDictionary);
                    }
                    // The user dictionary is shared, so its culture follows the dictionary
                    // assigned most recently to any checker.
                    if (this.m_UserDictionary.Culture != dictionary.Culture)
                    {
                        this.m_UserDictionary.Culture = dictionary.Culture;
                    }
                }
                if (spellChecker.Culture != dictionary.Culture)
                {
                    spellChecker.Culture = dictionary.Culture;
                }
                spellChecker.SpellCheckMode = SpellCheckMode.AsYouType;
            }
            else
            {
                spellChecker.SpellCheckMode = SpellCheckMode.OnDemand;
                spellChecker.Culture = CultureInfo.InvariantCulture;
            }
            // Select edit control
            Control control = spellCheckerWrapper.GetEditControl();
            RichEditControl richEditControl = control as RichEditControl;
            if (richEditControl != null)
            {
                // Setting null first makes the control take the checker as a new one, even if it
                // is the same object; automatic culture detection is turned off so the checker's
                // culture is used.
                richEditControl.SpellChecker = null;
                richEditControl.SpellChecker = spellChecker;
                richEditControl.Options.SpellChecker.AutoDetectDocumentCulture = false;
                richEditControl.Refresh();
            }
            else
            {
                // Other controls are re-checked only when they are MemoEdit and a dictionary is
                // active.
                if (control is MemoEdit && spellChecker.SpellCheckMode == SpellCheckMode.AsYouType)
                {
                    spellChecker.Check(control);
                }
            }
        }

        /// <summary>
        /// Runs on a background thread. It loads the dictionary for one key, publishes it under the
        /// lock, and then gives it to every wrapper that queued for that key.
        /// </summary>
        private void LoadDictionary(string dictionaryKey)
        {
            // We use a temp folder for extracting the hunspell dictionary.
            // The DevExpress.XtraSpellChecker.HunspellDictionary generates the following exception:
            // System.Reflection.TargetInvocationException: "Exception has been thrown by the target of an invocation."
            // System.TypeInitialization: "The type initializer for 'DevExpress.XtraSpellChecker.Hunspell.Hunspell' threw an exception."
            // System.AccessViolationException: "Attempted to read or write protected memory. This is often an indication that other memory is corrupt."
            // While trying to load the (potentially already loaded) dictionary from the loaded executable directory.

            ISpellCheckerDictionary dictionary = null;
            try
            {
                if (!Directory.Exists(this.ExtractedDictionaryPath)) Directory.CreateDirectory(this.ExtractedDictionaryPath);

                string dicPath = Path.Combine(this.ExtractedDictionaryPath, dictionaryKey + ".dic");
                string affPath = Path.Combine(this.ExtractedDictionaryPath, dictionaryKey + ".aff");

                // Extracted files are reused; the zip is opened only when the .dic or .aff file is
                // missing, and only the missing file is written.
                if (!File.Exists(dicPath) || !File.Exists(affPath))
                {
                    Stream dictionaryStream = File.OpenRead(Path.Combine(this.DictionaryPath, dictionaryKey + ".zip"));
                    InternalZipFileCollection zip = InternalZipArchive.Open(dictionaryStream);
                    try
                    {
                        if (!File.Exists(dicPath)) this.DecompressFile(zip, dicPath);
                        if (!File.Exists(affPath)) this.DecompressFile(zip, affPath);
                    }
                    finally
                    {
                        dictionaryStream.Dispose();
                        this.DisposeZipFileStreams(zip);
                    }
                }

                // If the zip had no matching entry, the file is still missing here, Load throws,
                // and the failure goes through the catch below.
                HunspellDictionary tmpDictionary = new HunspellDictionary();
                tmpDictionary.Culture = new CultureInfo(dictionaryKey);
                tmpDictionary.DictionaryPath = dicPath;
                tmpDictionary.GrammarPath = affPath;
                tmpDictionary.Load();
                dictionary = tmpDictionary;
            }
            catch (Exception ex)
            {
                dictionary = null;
                tsTextEditors.TraceEvent(TraceEventType.Error, 1, "Failed to load spell checker dictionary files for key {0}: {1}", dictionaryKey, ex);
            }
            if (dictionary != null)
            {
                // The user dictionary is built once, before any wrapper receives a dictionary, so
                // SetDictionary can attach it.
                lock (this.m_UserDictionaryLock)
                {
                    if (this.m_UserDictionary == null)
                    {
                        this.m_UserDictionary = this.InitUserDictionary();
                    }
                }
            }
            SpellCheckerWrapperBase[] spellCheckers = null;
            // On success the queued wrappers are copied out so they can be served outside the
            // lock. On failure the key is removed from both the key list and the loaded map, so
            // the menu no longer offers it and a later request hits the unknown-key path. Either
            // way the queue is emptied.
            lock (this.m_Lock)
            {
                if (dictionary != null)
                {
                    this.m_LoadedDictionaries[dictionaryKey] = dictionary;
                    spellCheckers = new SpellCheckerWrapperBase[this.m_SpellCheckerQueues[dictionaryKey].Count];
                    this.m_SpellCheckerQueues[dictionaryKey].CopyTo(spellCheckers, 0);
                }
                else
                {
                    this.m_DictionaryKeys.Remove(dictionaryKey);
                    this.m_LoadedDictionaries.Remove(dictionaryKey);
                }
                this.m_SpellCheckerQueues[dictionaryKey].Clear();
            }
            if (spellCheckers != null)
            {
                tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Initializing {0} queued spell checkers with a loaded dictionary", spellCheckers.Length);
                foreach (SpellCheckerWrapperBase spellChecker in spellCheckers)
                {
                    try
                    {
                        Control control = spellChecker.GetEditControl();
                        // Controls that were disposed while the load ran are skipped. Invoke runs
                        // SetDictionary on the control's UI thread and waits for it, and a failure
                        // for one wrapper does not stop the others.
                        if (control != null && !control.IsDisposed)
                        {
                            control.Invoke((MethodInvoker)delegate
                            {
                                this.SetDictionary(spellChecker, dictionary);
                            });
                        }
                        else
                        {
                            tsTextEditors.TraceEvent(TraceEventType.Verbose, 0, "Spellcheck has been disposed. Dictionary will not be assigned");
                        }
                    }
                    catch (Exception ex)
                    {
                        tsTextEditors.TraceEvent(TraceEventType.Error, 1, "Failed to assign dictionary to a queued spell checker: {0}", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Copies the zip entry whose name matches the target file name, such as "de-CH.dic", into
        /// a new file, 10 bytes per read until Read returns 0. If no entry matches, no file is
        /// created.
        /// </summary>
        private void DecompressFile(InternalZipFileCollection files, string filePath)
        {
            Stream stream = null;
            string fileName = Path.GetFileName(filePath);
            foreach (InternalZipFile file in files)
            {
                if (file.FileName == fileName)
                {
                    stream = file.FileDataStream;
                    break;
                }
            }
            if (stream != null)
            {
                using (FileStream f = File.Create(filePath))
                {
                    byte[] buffer = new byte[10];
                    while (true)
                    {
                        int bytesRead = stream.Read(buffer, 0, 10);
                        if (bytesRead == 0) break;
                        f.Write(buffer, 0, bytesRead);
                    }
                }
            }
        }

        /// <summary>
        /// Disposes every entry's data stream and then empties the collection.
        /// </summary>
        private void DisposeZipFileStreams(InternalZipFileCollection files)
        {
            foreach (InternalZipFile file in files)
            {
                file.FileDataStream.Dispose();
            }
            files.Clear();
        }

        /// <summary>
        /// Builds the custom dictionary from stored words that are global (null user ID) or belong
        /// to the current user, limited to the two word business-object types. Any failure gives an
        /// empty dictionary instead of an exception.
        /// </summary>
        private SpellCheckerCustomDictionary InitUserDictionary()
        {
            SpellCheckerCustomDictionary customDictionary = new SpellCheckerCustomDictionary();
            try
            {
                string query = "SELECT SpellCheckerWord_ID, SpellCheckerWord_BOID, SpellCheckerWord_Word";
                query += " FROM tbw2SpellCheckerWords";
                query += " WHERE (SpellCheckerWord_User_ID Is NULL OR SpellCheckerWord_User_ID = " + this.m_Portal.User.ID + ")";
                query += " AND SpellCheckerWord_BOID IN (" + this.m_Portal.GetItemIDbyGUID(SpellCheckerDictionaries.WordGlobalGUID) + ", " + this.m_Portal.GetItemIDbyGUID(SpellCheckerDictionaries.WordPersonnelGUID) + ")";
                
                OblaTec.BW2Browser.Tools.Table dictWords = this.m_Portal.GetTableNoCacheUpdate(query);
                List<string> dictionaryWords = new List<string>();
                // Each row's SpellCheckerWord_Word value goes through Convert.ToString; AddWords
                // is called only when there is at least one word.
                for (int i = 0; i < dictWords.RowCount; i++)
                {
                    dictionaryWords.Add(Convert.ToString(dictWords.GetValue(i, "SpellCheckerWord_Word")));
                }
                if (dictionaryWords.Count > 0)
                {
                    customDictionary.AddWords(dictionaryWords);
                }
                tsTextEditors.TraceEvent(TraceEventType.Verbose, 1, "Loaded spell checker user dictionary with {0} words", dictionaryWords.Count);
            }
            catch (Exception ex)
            {
                customDictionary = new SpellCheckerCustomDictionary();
                tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to initialize spell checker user dictionary: {0}", ex);
            }
            return customDictionary;
        }

        /// <summary>
        /// Matches case-insensitively and returns the canonical casing, so "EN-UK" becomes "en-GB"
        /// and "De-ch" becomes "de-CH". Other codes are returned unchanged; null or empty gives
        /// null.
        /// </summary>
        private string MapCultureInfo(string langCode)
        {
            if (String.IsNullOrEmpty(langCode)) return null;

            switch (langCode.ToLower(CultureInfo.InvariantCulture))
            {
                case "en-uk":
                    return "en-GB";
                case "en-us":
                    return "en-US";
                case "de-de":
                    return "de-DE";
                case "de-ch":
                    return "de-CH";
                case "fr-fr":
                    return "fr-FR";
                case "it-it":
                    return "it-IT";
                default:
                    return langCode;
            }
        }
    }

    /// <summary>
    /// Wrapper for a TextEditorControl that spell-checks its TextEditor control.
    /// </summary>
    public class SpellCheckerWrapper : SpellCheckerWrapperBase
    {
        public SpellCheckerWrapper(TextEditorControl ownerEditorControl, OblaTec.BW2Browser.Portal portal, Dictionary<string, string> localization) : base(ownerEditorControl, ownerEditorControl.TextEditor, portal, localization)
        {
        }

        /// <summary>
        /// Replaces the range given by currentWord.Start and Length with the given word. Controls
        /// that are not a RichEditControl are left unchanged.
        /// </summary>
        protected override void FixWord(string word)
        {
            RichEditControl editControl = this.textEditor as RichEditControl;
            if (editControl == null) return;

            // change Word should be undo-able in one step
            editControl.Document.BeginUpdate();
            try
            {
                DocumentRange range = editControl.Document.CreateRange(this.currentWord.Start, this.currentWord.Length);
                editControl.Document.Replace(range, word);
            }
            finally
            {
                editControl.Document.EndUpdate();
            }

        }
    }

    /// <summary>
    /// A word in the document: Start and Length are the document positions that FixWord turns into
    /// a range.
    /// </summary>
    public class TextEditorWord
    {
        public string Word;
        public int Start;
        public int Length;
    }
}
