namespace Nortavex.Business.Finance.Messages.Utils
{
    /// <summary>
    /// Text helpers for the fields of payment messages.
    /// </summary>
    public static class PaymentGeneratorUtils
    {
        /// <summary>
        /// Cuts text to at most maxLength characters; null stays null.
        /// </summary>
        public static string Truncate(string text, int maxLength)
        {
            if (text == null || text.Length <= maxLength)
            {
                return text;
            }
            return text.Substring(0, maxLength);
        }
    }
}
