namespace Nortavex.PrimeUpdate.Utils
{
    /// <summary>
    /// The part's helper namespace. The update services import it, but every helper they call
    /// (IsEmpty, trace output) comes from Nortavex.Utils and Nortavex.Diagnostics.Extensions, so
    /// the namespace holds this type only.
    /// </summary>
    internal static class PrimeUpdateUtils
    {
    }
}
