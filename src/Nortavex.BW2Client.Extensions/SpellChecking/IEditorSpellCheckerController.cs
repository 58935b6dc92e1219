using System.Collections;
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions.SpellChecking
{
    /// <summary>
    /// Provides interface for spell checker module
    /// </summary>
    public interface IEditorSpellCheckerController
    {
        /// <summary>
        /// Reads default dictionary culture code
        /// </summary>
        /// <returns>Default culture code</returns>
        string GetCurrentCultureCode();
        /// <summary>
        /// Gets spell checker dictionary data
        /// </summary>
        /// <param name="cultureCode"> Dictionary culture code</param>
        /// <returns><see cref="SpellCheckerDictionaryData"/>></returns>
        Task<SpellCheckerDictionaryData> GetDictionaryData(string cultureCode);
        /// <summary>
        /// Gets spell checker words from storage
        /// </summary>
        /// <returns>Spell checker words</returns>
        Task<ICollection> GetSpellCheckerWords();
        /// <summary>
        /// Adds word to spell checker dictionary
        /// </summary>
        /// <param name="interactive"><see cref="IInteractive"/> instance</param>
        /// <param name="value">Spell check value</param>
        /// <param name="isGlobal">True if word should be added to GLOBAL dictionary</param>
        Task AddWord(IInteractive interactive, string value, bool isGlobal);
        /// <summary>
        /// Gets spell checker available dictionary culture codes
        /// </summary>
        /// <returns><see cref="HashSet{T}"/> Of culture codes</returns>
        Task<HashSet<string>> GetCultureCodes();
    }
}
