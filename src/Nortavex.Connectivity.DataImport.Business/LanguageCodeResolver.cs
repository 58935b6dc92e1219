using System;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Resolves language codes (the Dimension_Code of the language dimension, e.g. "D", "F", "I")
    /// to the language item and to the portal's language number, the two-digit suffix of the
    /// caption columns (Caption_Caption01, Caption_Caption02...).
    /// </summary>
    public class LanguageCodeResolver : ItemIDResolver
    {
        private const string LanguageGuid = "0c4ab787-2c1e-4a17-a708-9af64a2cb712";

        private readonly string m_DefaultLanguageCode;

        public LanguageCodeResolver(Portal p, string defaultLanguageCode)
            : base(p, LanguageGuid, new[] { "Dimension_Code" })
        {
            m_DefaultLanguageCode = defaultLanguageCode;
        }

        /// <summary>
        /// Gives the caption suffix of a language code; an empty code stands for the default
        /// language given to the constructor.
        /// </summary>
        public string ResolveSystemLanguageCode(string languageCode)
        {
            if (string.IsNullOrEmpty(languageCode))
            {
                languageCode = m_DefaultLanguageCode;
            }

            ItemUniqueId id = ResolveID(new[] { languageCode });
            int number = id == null ? 0 : m_Portal.ConvertLanguageIdToLanguageNumber(id.Id);
            if (number == 0)
            {
                throw new ArgumentException($"Language code [{languageCode}] is not a language of the portal.");
            }

            return number.ToString("00");
        }
    }
}
