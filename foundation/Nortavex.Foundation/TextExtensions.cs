namespace Nortavex
{
    /// <summary>
    /// Text helpers of the Nortavex namespace.
    /// </summary>
    public static class TextExtensions
    {
        /// <summary>
        /// The text itself, or the fallback when the text is null or "".
        /// </summary>
        public static string CoalesceNullOrEmpty(this string text, string fallback)
        {
            return string.IsNullOrEmpty(text) ? fallback : text;
        }

        /// <summary>
        /// Whether the text ends with the value, compared in the invariant culture ignoring case.
        /// </summary>
        public static bool EndsWithInvariantCultureIgnoreCase(this string text, string value)
        {
            return text.EndsWith(value, System.StringComparison.InvariantCultureIgnoreCase);
        }
    }
}
