namespace Nortavex.Business.Common
{
    /// <summary>
    /// A time interval value provider that another part registers in the container; when one is registered, it serves
    /// <see cref="ITimeIntervalValueProvider"/> in place of the built-in one.
    /// </summary>
    public interface ICustomTimeIntervalValueProvider : ITimeIntervalValueProvider
    {
    }
}
