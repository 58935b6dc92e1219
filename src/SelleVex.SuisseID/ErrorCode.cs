namespace SelleVex.SuisseID
{
    /// <summary>
    /// Error code of the last failed call, as the native library returns it (a 32-bit value);
    /// ErrorMessage gives its text.
    /// </summary>
    public enum ErrorCode : int
    {
    }
}
