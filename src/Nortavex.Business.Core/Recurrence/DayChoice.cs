/*
 * Byte-backed choices starting at None = 1 up to Last = 6, so 0 names no member.
 */
namespace Nortavex.Business.Recurrence
{
    public enum DayChoice : byte
    {
        None = 1,
        First,
        Second,
        Third,
        Fourth,
        Last
    }
}
