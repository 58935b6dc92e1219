namespace Nortavex.PrimeUpdate
{
    /// <summary>
    /// Severity attached to UpdatingException; Critical is 1, NonCritical is 2.
    /// </summary>
    public enum UpdatingExceptionLevel
    {
        Critical = 1,
        NonCritical = 2,
    }
}
