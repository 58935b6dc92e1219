namespace Nortavex
{
    /// <summary>
    /// Looks up the portal's translations; a key without a translation is returned as it is.
    /// </summary>
    public interface ITranslationService
    {
        /// <summary>
        /// The translation in the current user's language.
        /// </summary>
        string GetTranslationByKey(string key);

        string GetTranslationByKey(string key, int languageNumber);
    }
}
