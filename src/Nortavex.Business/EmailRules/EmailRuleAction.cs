using System;
namespace Nortavex.Business.EmailRules
{
    /// <summary>
    /// Describes one rule action through four conversion delegates: stored string to values, values
    /// back to string, values to display text, and control input to values. Any delegate left unset
    /// is null, so callers invoking it without a check throw.
    /// </summary>
    public class EmailRuleAction
    {
        /// <summary>
        /// Navn
        /// </summary>
        public string Name { get; set; }


        /// <summary>
        /// Func som hendter conversion fra visuel kontrol til values array / objekter. 
        /// Argument er values fra emnerelinje. Hvis list er null eller elementer er null, skal standard værdi vælges i UI
        /// </summary>
        public Func<object[], object[]> GetValuesFunc { get; set; }


        /// <summary>
        /// Func som henter visningstekst for visuel kontrol fra values array / objekter
        /// </summary>
        public Func<object[], string> GetDisplayTextFunc { get; set; }


        /// <summary>
        /// Converter en value string til værdier/objekter
        /// </summary>
        public Func<string, object[]> ConvertToValuesFunc { get; set; }


        /// <summary>
        /// Converter en liste af værdier/objekter til string
        /// </summary>
        public Func<object[], string> ConvertToStringFunc { get; set; }
    }
}
