/*
 * Declares rounding a decimal amount into a RoundedAmount.
 */
namespace Nortavex.Business
{
    public interface IRoundingRule
    {
        RoundedAmount Round(decimal amount);
    }
}
