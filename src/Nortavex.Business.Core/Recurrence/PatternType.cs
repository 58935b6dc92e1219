/*
 * Byte values run from Daily 1 to Yearly 4; 0 names no member.
 */
namespace Nortavex.Business.Recurrence
{
    public enum PatternType : byte
    {
        Daily = 1,
        Weekly,
        Monthly,
        Yearly
    }
}
