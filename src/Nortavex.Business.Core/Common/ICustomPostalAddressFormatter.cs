namespace Nortavex.Business.Common
{
    /// <summary>
    /// A postal address formatter that another part registers in the container; when one is registered, it serves
    /// <see cref="IPostalAddressFormatter"/> in place of the built-in one.
    /// </summary>
    public interface ICustomPostalAddressFormatter : IPostalAddressFormatter
    {
    }
}
