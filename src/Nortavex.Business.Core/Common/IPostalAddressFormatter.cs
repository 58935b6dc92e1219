/*
 * Declares formatting a postal address as a string, with the country optionally appended.
 */
namespace Nortavex.Business.Common
{
    public interface IPostalAddressFormatter
    {
        string Format(PostalAddress postalAddress, bool isAppendCountry);
    }
}
