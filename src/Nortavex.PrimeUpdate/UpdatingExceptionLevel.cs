namespace Nortavex.PrimeUpdate
{
    /// <summary>
    /// Severity attached to UpdatingException; Critical is 1, NonCritical is 2, Error (a failure
    /// reported back from the update domain) is 3.
    /// </summary>
    public enum UpdatingExceptionLevel
    {
        Critical = 1,
        NonCritical = 2,
        Error = 3,
    }
}
