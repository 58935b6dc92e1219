/*
 * Provides as-you-type spell checking for an editor, with its own right-click menu entries. Init
 * must run first: it stores the editor, resources and interactive context, and switches off the
 * checker's built-in form and menu. LoadDictionary then fetches the list of culture codes and the
 * custom word list once per instance. It takes the Hunspell dictionary for a culture from a static
 * cache shared by every instance, or loads and caches it on first use. The dictionaries are
 * attached back on the control's thread. GetContextMenuItems builds the menu entries: suggestions
 * and add/ignore entries for the word at the caret, then a language submenu whose items call
 * LoadDictionary again.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.SpellChecking;
using Nortavex.Controls.TextEditor;
using Nortavex.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraRichEdit.Menu;
using DevExpress.XtraSpellChecker;

namespace Nortavex.Controls.SpellChecking
{
   internal class EditorSpellChecker : IEditorSpellChecker, IDisposable
   {
      // dictionaries within the application should be cached so that they don't need to be loaded again each time when the form is opened
      private static readonly IDictionary<string, HunspellDictionary> spellCheckerDictionaries = new Dictionary<string, HunspellDictionary>();
      private readonly IEditorSpellCheckerController controller;

      private ISpellCheckableEditor editor;
      private IResourceManager resourceManager;

      private IInteractiveContext interactiveContext;
      /// <summary>
      /// Caps the number of suggestions in the context menu; any further suggestions from the
      /// checker are dropped.
      /// </summary>
      private const int MaxCountOfSuggestions = 5;

      private readonly SpellChecker spellChecker = new SpellChecker();
      /// <summary>
      /// Stays null until the first LoadDictionary call and is then reused; it also decides whether
      /// the language submenu appears.
      /// </summary>
      private HashSet<string> cultureCodes;
      /// <summary>
      /// Built once per instance from the controller's word list; only its Culture is updated when
      /// the language changes.
      /// </summary>
      private SpellCheckerCustomDictionary spellCheckerCustomDictionary;

      public EditorSpellChecker(IEditorSpellCheckerController controller)
      {
         this.controller = controller;
      }

      public void Dispose()
      {
         // The editor is null if Init was never called, so there is nothing to detach.
         if (editor != null)
         {
            editor.SpellChecker = null;
         }

         spellChecker?.Dispose();
      }

      public void Init(ISpellCheckableEditor editor, IResourceManager resourceManager, IInteractiveContext interactiveContext)
      {
         this.editor = editor;
         this.resourceManager = resourceManager;
         this.interactiveContext = interactiveContext;

         // The built-in form and menu are off because the menu entries come from
         // GetContextMenuItems instead.
         spellChecker.CheckAsYouTypeOptions.ShowSpellCheckForm = false;
         spellChecker.SpellCheckMode = SpellCheckMode.AsYouType;
         spellChecker.SetShowSpellCheckMenu(editor.GetControl(), false);
      }

      public async Task LoadDictionary(IInteractive interactive, string cultureCode = null)
      {
         if (cultureCodes == null)
         {
            cultureCodes = await controller.GetCultureCodes();
         }

         // With no code given, the current culture is used. The language submenu always passes an
         // explicit code.
         if (cultureCode.IsEmpty())
         {
            cultureCode = controller.GetCurrentCultureCode();
         }

         // The editor has no checker from here until AddDictionaries attaches it again, so the
         // dictionary list can be cleared and rebuilt.
         editor.SpellChecker = null;

         spellChecker.Dictionaries.Clear();
         spellChecker.Culture = new System.Globalization.CultureInfo(cultureCode);
         var control = editor.GetControl();

         // With no languages available, the dictionaries stay cleared and the checker stays
         // detached; the control is only repainted.
         if (cultureCodes.IsEmpty())
         {
            control.SafeInvoke(c =>
            {
               c.Refresh();
            });
            return;
         }

         if (spellCheckerCustomDictionary == null)
         {
            spellCheckerCustomDictionary = new SpellCheckerCustomDictionary();
            spellCheckerCustomDictionary.AddWords(await controller.GetSpellCheckerWords());
         }

         spellCheckerCustomDictionary.Culture = spellChecker.Culture;

         // Cache hit: the parsed dictionary is shared across instances and is not loaded again.
         if (spellCheckerDictionaries.TryGetValue(cultureCode, out var spellCheckerDictionary))
         {
            AddDictionaries(control, spellCheckerDictionary);
            return;
         }

         spellCheckerDictionary = new HunspellDictionary();
         spellCheckerDictionary.Culture = spellChecker.Culture;

         var spellCheckerData = await controller.GetDictionaryData(cultureCode);

         using (var dictionaryMemoryStream = new MemoryStream(spellCheckerData.Dictionary))
         using (var grammarMemoryStream = new MemoryStream(spellCheckerData.Grammar))
         {
            // Parsing runs on the thread pool. The streams are disposed only after the await
            // completes, because the await is inside the using blocks.
            await Task.Run(() =>
            {
               spellCheckerDictionary.LoadFromStream(dictionaryMemoryStream, grammarMemoryStream);
            });
         }

         // Two concurrent loads of the same uncached culture may both reach this point; the later
         // one replaces the cached entry.
         spellCheckerDictionaries[cultureCode] = spellCheckerDictionary;
         AddDictionaries(control, spellCheckerDictionary);
      }

      /// <summary>
      /// A lazy iterator. Suggestion entries appear only when the editor is writable, and the
      /// language submenu only when culture codes exist. The submenu starts a new group only when
      /// suggestion entries may come before it.
      /// </summary>
      public IEnumerable<DXMenuItem> GetContextMenuItems(bool isReadOnly)
      {
         if (!isReadOnly)
         {
            foreach (var menuItem in GetContextSuggestionMenuItems())
            {
               yield return menuItem;
            }
         }

         if (cultureCodes.IsEmpty())
         {
            yield break;
         }

         var languageMenu = new DXSubMenuItem(resourceManager.GetLocalizableText("SpellCheckLanguage"))
         {
            BeginGroup = !isReadOnly,
            ImageOptions =
            {
               Image = resourceManager.GetPicture("spellcheck", new Size(16, 16))
            }
         };

         // A menu item is checked when its code equals the culture name exactly, e.g. "de-DE"
         // against "de-DE".
         var cultureCode = spellChecker.Culture.Name;
         foreach (var code in cultureCodes)
         {
            var isChecked = cultureCode == code;
            // Each lambda captures its own loop variable, so each item reloads its own culture.
            languageMenu.Items.Add(CreateMenuCheckItem(resourceManager.GetLocalizableText(code), isChecked, async i =>
            {
               await LoadDictionary(i, code);
            }));
         }

         yield return languageMenu;
      }

      /// <summary>
      /// The culture dictionary is added first, then the custom words. The checker is attached
      /// again and the whole control is checked at once, so existing text is marked under the new
      /// language.
      /// </summary>
      private void AddDictionaries(Control control, HunspellDictionary dictionary)
      {
         // This is an async operation, so let's invoke it to the control's thread.
         control.SafeInvoke(c =>
         {
            spellChecker.Dictionaries.Add(dictionary);
            spellChecker.Dictionaries.Add(spellCheckerCustomDictionary);

            editor.SpellChecker = spellChecker;
            spellChecker.Check(c);
         });
      }

      private IEnumerable<DXMenuItem> GetContextSuggestionMenuItems()
      {
         // No word at the caret, or a correctly spelled word, yields no entries at all.
         var wordInfo = editor.GetWordInfo();
         if (wordInfo != null)
         {
            if (!spellChecker.IsMisspelledWord(wordInfo.Word, spellChecker.Culture))
            {
               yield break;
            }

            var items = spellChecker.GetSuggestions(wordInfo.Word).Take(MaxCountOfSuggestions).ToList();

            // A single "no suggestions" entry is shown with a null action, so clicking it does
            // nothing.
            if (items.IsEmpty())
            {
               yield return CreateMenuItem(resourceManager.GetLocalizableText("SpellChecker_NoSuggestions"), null);
            }
            else
            {
               foreach (var item in items)
               {
                  yield return CreateMenuItem(item.Suggestion, async i => await ReplaceText(wordInfo, item.Suggestion));
               }
            }

            // Ignore starts a new group, which separates these three entries from the suggestions
            // above them.
            yield return CreateMenuItem(resourceManager.GetLocalizableText("SpellChecker_Ignore"), async i => await AddText(i, wordInfo.Word, AddingTextSourceType.Ignore), true);
            yield return CreateMenuItem(resourceManager.GetLocalizableText("SpellChecker_Add"), async i => await AddText(i, wordInfo.Word, AddingTextSourceType.User));
            yield return CreateMenuItem(resourceManager.GetLocalizableText("SpellChecker_AddGlobal"), async i => await AddText(i, wordInfo.Word, AddingTextSourceType.Global));
         }
      }

      /// <summary>
      /// Synchronous; it is async only to fit the Func&lt;IInteractive, Task&gt; menu action shape.
      /// </summary>
      private async Task ReplaceText(TextEditorWord info, string value)
      {
         editor.ReplaceText(info.Start, info.Length, value);

         await Task.CompletedTask;
      }

      /// <summary>
      /// Ignore only updates this checker's in-memory ignore list. User and Global add the word to
      /// the checker at once and then persist it through the controller, with the flag false or
      /// true.
      /// </summary>
      private async Task AddText(IInteractive interactive, string value, AddingTextSourceType sourceType)
      {
         switch (sourceType)
         {
            case AddingTextSourceType.Ignore:
            {
               spellChecker.IgnoreList.Add(value);
               break;
            }

            case AddingTextSourceType.User:
            {
               spellChecker.DictionaryHelper.AddWord(value);
               await controller.AddWord(interactive, value, false);
               break;
            }

            case AddingTextSourceType.Global:
            {
               spellChecker.DictionaryHelper.AddWord(value);
               await controller.AddWord(interactive, value, true);
               break;
            }

            default:
               throw new ArgumentOutOfRangeException(nameof(sourceType));
         }
      }

      /// <summary>
      /// The click runs the action inside the interactive context; a null action becomes a
      /// completed task, so nothing happens.
      /// </summary>
      private RichEditMenuItem CreateMenuItem(string caption, Func<IInteractive, Task> action, bool isBeginGroup = false)
      {
         return new RichEditMenuItem(caption, async (s, e) =>
         {
            await interactiveContext.ExecuteAsInteractiveAsync(async i => await (action?.Invoke(i) ?? Task.CompletedTask));
         })
         {
            BeginGroup = isBeginGroup
         };
      }

      /// <summary>
      /// Like CreateMenuItem, but it produces a check item, used for the language choices.
      /// </summary>
      private RichEditMenuCheckItem CreateMenuCheckItem(string caption, bool isChecked, Func<IInteractive, Task> action)
      {
         return new RichEditMenuCheckItem(caption, isChecked, null, async (s, e) =>
         {
            await interactiveContext.ExecuteAsInteractiveAsync(async i => await action?.Invoke(i));
         });
      }
   }
}
