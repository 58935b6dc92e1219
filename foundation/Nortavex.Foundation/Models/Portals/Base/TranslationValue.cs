using System.Collections.Generic;

namespace Nortavex.Models.Portals.Base
{
    /// <summary>
    /// One text in several languages, kept by language number.
    /// </summary>
    public class TranslationValue
    {
        private readonly Dictionary<int, string> translations = new Dictionary<int, string>();

        /// <summary>
        /// Sets the text of a language; a later call for the same language replaces it.
        /// </summary>
        public void AddTranslation(int languageNumber, string text)
        {
            translations[languageNumber] = text;
        }

        /// <summary>
        /// The text of the language, or "" when it has none.
        /// </summary>
        public string GetTranslation(int languageNumber)
        {
            string text;
            return translations.TryGetValue(languageNumber, out text) && text != null ? text : "";
        }
    }
}
