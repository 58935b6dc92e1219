/*
 * Pairs a placeholder string with its salutation text in two public fields.
 */
namespace Nortavex.WS.Entities
{
    public class SalutationInfo
    {
        public string placeholder;
        public string salutation;
    }
}
