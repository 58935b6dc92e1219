using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions
{
    public static class TranslationCacheExtensions
    {
        /// <summary>
        /// Gets caption for directive if it exists in cache, otherwise returns directive
        /// </summary>
        /// <param name="source">TranslationCache</param>
        /// <param name="text">Text to be checked</param>
        /// <returns>Text caption or the same text</returns>
        public static string GetTranslationText(this TranslationCache source, string text)
        {
            // Text without a translation comes back unchanged, so the caller always gets something
            // it can show.
            return source.ContainsTranslation(text) ? source.GetFieldCurrentCaption(text) : text;
        }
    }
}
