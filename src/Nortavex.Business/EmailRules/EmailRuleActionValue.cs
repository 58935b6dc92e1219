using System;
namespace Nortavex.Business.EmailRules
{
    /// <summary>
    /// Holds only the saved text; turning it into values needs the action whose identifier matches
    /// ActionId.
    /// </summary>
    public class EmailRuleActionValue
    {
        /// <summary>
        /// Identifier for <see cref="EmailRuleAction"/> objektet
        /// </summary>
        public Guid ActionId { get; set; }


        /// <summary>
        /// Værdistreng. Konverteres via <see cref="EmailRuleAction.ConvertToValuesFunc"/>
        /// </summary>
        public string Value { get; set; }
    }
}
