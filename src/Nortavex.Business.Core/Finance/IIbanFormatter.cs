/*
 * Declares adding IBAN formatting to a string and clearing it again.
 */
namespace Nortavex.Business.Finance
{
    public interface IIbanFormatter
    {
        string Format(string source);
        string ClearFormat(string source);
    }
}
