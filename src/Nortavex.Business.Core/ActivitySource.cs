/// <summary>
/// Lists two activity sources with explicit integer values: Prime is 0 and Google is 1.
/// </summary>
public enum ActivitySource
{
    Prime = 0,
    Google = 1
}
